Option Strict Off
Option Explicit On

Imports System.Web

Namespace JalveTec
Partial Public Class clsComponent

#Region "Content"
    ''' <summary>
    ''' Returns the full select element as one HTML string for a page to emit; nothing is written to
    ''' the response here. The three ByRef parameters are only read, never assigned, so callers see
    ''' no change to the variables they pass. strSelected is compared with the plain = operator
    ''' against each lowercase code below. A value that differs in case or spacing, or matches no
    ''' code, leaves every option unselected. Nothing compares equal to "us" here, since VB treats
    ''' it as an empty string, so that case also selects no option. With no option marked, a browser
    ''' shows the first option, United States of America, as the current choice. sFieldName becomes
    ''' the name under which the choice is posted, "Country" unless the caller gives another.
    ''' </summary>
    Public Function insCountryList(ByRef strSelected As String, ByRef FormName As String, ByRef strWidth As String, _
                            Optional ByVal sFieldName As String = "Country") As String
        ' A fresh builder is created on every call, so repeated calls in one request never append
        ' to each other's output.
        Dim SBm As New StringBlock

        ' All Send calls in this block go to the same builder created above, so the element is
        ' assembled in one piece.
        With SBm
            ' FormName is written into the onchange script as a bare JavaScript expression, not as
            ' a quoted string. It must therefore resolve in the page's script to the form object,
            ' and that form needs a field named State for the second argument. The try/catch
            ' discards any error from that call. On a page with no StateBox function, no such form
            ' or no State field, changing the country still works and only the state update is
            ' skipped. strWidth is placed between "width:" and "px", so it must be a bare number:
            ' "180" yields style="width:180px", while "180px" would yield "180pxpx" and the width
            ' would be ignored. sFieldName, strWidth and FormName are inserted as given with no
            ' encoding, so none of them may contain a double quote, or the attribute would end
            ' early.
            .Send("<select name=""" & sFieldName & """ style=""width:" & strWidth & "px"" onchange=""try{StateBox(this, " & FormName & ".State);}catch(e){}"" class=""Dropdown"">")
            ' United States and Canada are sent ahead of the alphabetical list so they sit at the
            ' top of the drop-down. Being first, United States is also what the browser displays
            ' when strSelected matches no code. Moving another entry above this one changes that
            ' fallback display.
            .Send("<option value=""us""" & IIf(strSelected = "us", " selected=""selected""", "") & ">United States of America</option>")
            ' Canada is the second fixed entry placed ahead of the alphabetical list. Its code
            ' "ca" must not be repeated further down, or two options would carry the same value.
            .Send("<option value=""ca""" & IIf(strSelected = "ca", " selected=""selected""", "") & ">Canada</option>")
            ' From here the entries follow the order of their display names, not of their codes.
            ' Keep new entries in that order so the list stays searchable by eye. Each code must
            ' appear only once. A second option with the same code would also be marked selected,
            ' and a single-choice select then shows only one of them.
            .Send("<option value=""af""" & IIf(strSelected = "af", " selected=""selected""", "") & ">Afghanistan</option>")
            ' The comparison is evaluated once for every option line, so each call makes one
            ' string comparison per entry. With strSelected = "al", IIf returns the attribute text
            ' and this line emits <option value="al" selected="selected">Albania</option>. For any
            ' other value it returns an empty string, giving <option value="al">Albania</option>.
            .Send("<option value=""al""" & IIf(strSelected = "al", " selected=""selected""", "") & ">Albania</option>")
            ' The codes do not follow the display names alphabetically: "dz" sits between "al" and
            ' "as" because the line is placed by the name Algeria. Reordering these lines by code
            ' would scatter the names the user scans.
            .Send("<option value=""dz""" & IIf(strSelected = "dz", " selected=""selected""", "") & ">Algeria</option>")
            ' American Samoa has its own code, "as", separate from the "us" entry at the top of
            ' the list. Picking it posts "as", and only this line's comparison matches it when the
            ' page is rendered again.
            .Send("<option value=""as""" & IIf(strSelected = "as", " selected=""selected""", "") & ">American Samoa</option>")
            .Send("<option value=""ad""" & IIf(strSelected = "ad", " selected=""selected""", "") & ">Andorra</option>")
            .Send("<option value=""ao""" & IIf(strSelected = "ao", " selected=""selected""", "") & ">Angola</option>")
            ' Entries whose codes share a first letter with their names are still independent.
            ' Only the literal in the value attribute and the one in the comparison link a stored
            ' value to this option, so those two literals must always be edited together.
            .Send("<option value=""ai""" & IIf(strSelected = "ai", " selected=""selected""", "") & ">Anguilla</option>")
            .Send("<option value=""aq""" & IIf(strSelected = "aq", " selected=""selected""", "") & ">Antarctica</option>")
            .Send("<option value=""ag""" & IIf(strSelected = "ag", " selected=""selected""", "") & ">Antigua and Barbuda</option>")
            ' The value attribute and the compared literal are written separately on every line.
            ' If only one of them were changed, the option would post one code but restore only on
            ' the other, so saved records would come back unselected.
            .Send("<option value=""ar""" & IIf(strSelected = "ar", " selected=""selected""", "") & ">Argentina</option>")
            .Send("<option value=""am""" & IIf(strSelected = "am", " selected=""selected""", "") & ">Armenia</option>")
            .Send("<option value=""aw""" & IIf(strSelected = "aw", " selected=""selected""", "") & ">Aruba</option>")
            ' IIf returns Object, and joining it with & to the surrounding strings relies on
            ' Option Strict Off at the top of the file. Under Option Strict On, every option line
            ' would stop compiling.
            .Send("<option value=""au""" & IIf(strSelected = "au", " selected=""selected""", "") & ">Australia</option>")
            .Send("<option value=""at""" & IIf(strSelected = "at", " selected=""selected""", "") & ">Austria</option>")
            .Send("<option value=""az""" & IIf(strSelected = "az", " selected=""selected""", "") & ">Azerbaijan</option>")
            ' IIf evaluates both of its branch arguments on every call, not just the chosen one.
            ' Here both branches are constant strings, so that costs nothing and has no side
            ' effects.
            .Send("<option value=""bs""" & IIf(strSelected = "bs", " selected=""selected""", "") & ">Bahamas</option>")
            .Send("<option value=""bh""" & IIf(strSelected = "bh", " selected=""selected""", "") & ">Bahrain</option>")
            .Send("<option value=""bd""" & IIf(strSelected = "bd", " selected=""selected""", "") & ">Bangladesh</option>")
            .Send("<option value=""bb""" & IIf(strSelected = "bb", " selected=""selected""", "") & ">Barbados</option>")
            ' The display text goes between the option tags exactly as written, and only the value
            ' attribute is posted. Renaming a country here changes what users see but not what is
            ' stored, so existing records keep matching.
            .Send("<option value=""by""" & IIf(strSelected = "by", " selected=""selected""", "") & ">Belarus</option>")
            .Send("<option value=""be""" & IIf(strSelected = "be", " selected=""selected""", "") & ">Belgium</option>")
            .Send("<option value=""bz""" & IIf(strSelected = "bz", " selected=""selected""", "") & ">Belize</option>")
            .Send("<option value=""bj""" & IIf(strSelected = "bj", " selected=""selected""", "") & ">Benin</option>")
            .Send("<option value=""bm""" & IIf(strSelected = "bm", " selected=""selected""", "") & ">Bermuda</option>")
            .Send("<option value=""bt""" & IIf(strSelected = "bt", " selected=""selected""", "") & ">Bhutan</option>")
            ' Each option is sent in a separate call rather than joined into one literal. Adding,
            ' removing or moving a country therefore means adding, removing or moving one line
            ' here without touching the others.
            .Send("<option value=""bo""" & IIf(strSelected = "bo", " selected=""selected""", "") & ">Bolivia</option>")
            ' Display names may be several words long. Only the first characters affect where a
            ' line belongs in the order, so "Bosnia and Herzegovina" goes after Bolivia and before
            ' Botswana.
            .Send("<option value=""ba""" & IIf(strSelected = "ba", " selected=""selected""", "") & ">Bosnia and Herzegovina</option>")
            .Send("<option value=""bw""" & IIf(strSelected = "bw", " selected=""selected""", "") & ">Botswana</option>")
            .Send("<option value=""bv""" & IIf(strSelected = "bv", " selected=""selected""", "") & ">Bouvet Island</option>")
            .Send("<option value=""br""" & IIf(strSelected = "br", " selected=""selected""", "") & ">Brazil</option>")
            ' Territories are placed by their full English name, so British Indian Ocean Territory
            ' and British Virgin Islands sit together under B, not beside the country they are
            ' associated with.
            .Send("<option value=""io""" & IIf(strSelected = "io", " selected=""selected""", "") & ">British Indian Ocean Territory</option>")
            .Send("<option value=""vg""" & IIf(strSelected = "vg", " selected=""selected""", "") & ">British Virgin Islands</option>")
            .Send("<option value=""bn""" & IIf(strSelected = "bn", " selected=""selected""", "") & ">Brunei</option>")
            .Send("<option value=""bg""" & IIf(strSelected = "bg", " selected=""selected""", "") & ">Bulgaria</option>")
            .Send("<option value=""bf""" & IIf(strSelected = "bf", " selected=""selected""", "") & ">Burkina Faso</option>")
            .Send("<option value=""bi""" & IIf(strSelected = "bi", " selected=""selected""", "") & ">Burundi</option>")
            ' Cambodia's code "kh" cannot be derived from its English name. Anyone adding an entry
            ' must take the code from whatever the stored values already use, not build it from
            ' the display text.
            .Send("<option value=""kh""" & IIf(strSelected = "kh", " selected=""selected""", "") & ">Cambodia</option>")
            .Send("<option value=""cm""" & IIf(strSelected = "cm", " selected=""selected""", "") & ">Cameroon</option>")
            .Send("<option value=""cv""" & IIf(strSelected = "cv", " selected=""selected""", "") & ">Cape Verde</option>")
            ' Cayman Islands uses "ky". No code in the list is checked for uniqueness at run time,
            ' so a new line that reused an existing code would go unnoticed until two options
            ' rendered as selected.
            .Send("<option value=""ky""" & IIf(strSelected = "ky", " selected=""selected""", "") & ">Cayman Islands</option>")
            .Send("<option value=""cf""" & IIf(strSelected = "cf", " selected=""selected""", "") & ">Central African Republic</option>")
            .Send("<option value=""td""" & IIf(strSelected = "td", " selected=""selected""", "") & ">Chad</option>")
            .Send("<option value=""cl""" & IIf(strSelected = "cl", " selected=""selected""", "") & ">Chile</option>")
            .Send("<option value=""cn""" & IIf(strSelected = "cn", " selected=""selected""", "") & ">China</option>")
            .Send("<option value=""cx""" & IIf(strSelected = "cx", " selected=""selected""", "") & ">Christmas Island</option>")
            ' Like every entry, this one is marked only by an exact, case-sensitive match on its
            ' lowercase code. A stored "CC" would leave Cocos Islands unselected.
            .Send("<option value=""cc""" & IIf(strSelected = "cc", " selected=""selected""", "") & ">Cocos Islands</option>")
            .Send("<option value=""co""" & IIf(strSelected = "co", " selected=""selected""", "") & ">Colombia</option>")
            .Send("<option value=""km""" & IIf(strSelected = "km", " selected=""selected""", "") & ">Comoros</option>")
            ' Only one entry carries the name Congo, with code "cg". A value posted from this list
            ' for that name is therefore always "cg".
            .Send("<option value=""cg""" & IIf(strSelected = "cg", " selected=""selected""", "") & ">Congo</option>")
            .Send("<option value=""ck""" & IIf(strSelected = "ck", " selected=""selected""", "") & ">Cook Islands</option>")
            .Send("<option value=""cr""" & IIf(strSelected = "cr", " selected=""selected""", "") & ">Costa Rica</option>")
            .Send("<option value=""hr""" & IIf(strSelected = "hr", " selected=""selected""", "") & ">Croatia</option>")
            .Send("<option value=""cu""" & IIf(strSelected = "cu", " selected=""selected""", "") & ">Cuba</option>")
            .Send("<option value=""cy""" & IIf(strSelected = "cy", " selected=""selected""", "") & ">Cyprus</option>")
            ' A changed display name such as this one can be edited freely. The two "cz" literals
            ' are what tie saved data to the option and must stay as they are.
            .Send("<option value=""cz""" & IIf(strSelected = "cz", " selected=""selected""", "") & ">Czech Republic</option>")
            .Send("<option value=""dk""" & IIf(strSelected = "dk", " selected=""selected""", "") & ">Denmark</option>")
            .Send("<option value=""dj""" & IIf(strSelected = "dj", " selected=""selected""", "") & ">Djibouti</option>")
            .Send("<option value=""dm""" & IIf(strSelected = "dm", " selected=""selected""", "") & ">Dominica</option>")
            ' "do" is a VB keyword, but here it appears only inside string literals, so it has no
            ' effect on the code around it.
            .Send("<option value=""do""" & IIf(strSelected = "do", " selected=""selected""", "") & ">Dominican Republic</option>")
            ' East Timor is placed under E by its display name. Its code "tp" is what is stored
            ' and compared, whatever name is shown.
            .Send("<option value=""tp""" & IIf(strSelected = "tp", " selected=""selected""", "") & ">East Timor</option>")
            .Send("<option value=""ec""" & IIf(strSelected = "ec", " selected=""selected""", "") & ">Ecuador</option>")
            .Send("<option value=""eg""" & IIf(strSelected = "eg", " selected=""selected""", "") & ">Egypt</option>")
            .Send("<option value=""sv""" & IIf(strSelected = "sv", " selected=""selected""", "") & ">El Salvador</option>")
            .Send("<option value=""gq""" & IIf(strSelected = "gq", " selected=""selected""", "") & ">Equatorial Guinea</option>")
            .Send("<option value=""er""" & IIf(strSelected = "er", " selected=""selected""", "") & ">Eritrea</option>")
            .Send("<option value=""ee""" & IIf(strSelected = "ee", " selected=""selected""", "") & ">Estonia</option>")
            .Send("<option value=""et""" & IIf(strSelected = "et", " selected=""selected""", "") & ">Ethiopia</option>")
            ' Display names are written as plain text. Any name containing < or a double quote
            ' would become part of the markup, since nothing here encodes the text before sending
            ' it.
            .Send("<option value=""fk""" & IIf(strSelected = "fk", " selected=""selected""", "") & ">Falkland Islands</option>")
            .Send("<option value=""fo""" & IIf(strSelected = "fo", " selected=""selected""", "") & ">Faroe Islands</option>")
            .Send("<option value=""fj""" & IIf(strSelected = "fj", " selected=""selected""", "") & ">Fiji</option>")
            .Send("<option value=""fi""" & IIf(strSelected = "fi", " selected=""selected""", "") & ">Finland</option>")
            .Send("<option value=""fr""" & IIf(strSelected = "fr", " selected=""selected""", "") & ">France</option>")
            .Send("<option value=""gf""" & IIf(strSelected = "gf", " selected=""selected""", "") & ">French Guiana</option>")
            .Send("<option value=""pf""" & IIf(strSelected = "pf", " selected=""selected""", "") & ">French Polynesia</option>")
            .Send("<option value=""tf""" & IIf(strSelected = "tf", " selected=""selected""", "") & ">French Southern Territories</option>")
            .Send("<option value=""ga""" & IIf(strSelected = "ga", " selected=""selected""", "") & ">Gabon</option>")
            .Send("<option value=""gm""" & IIf(strSelected = "gm", " selected=""selected""", "") & ">Gambia</option>")
            .Send("<option value=""ge""" & IIf(strSelected = "ge", " selected=""selected""", "") & ">Georgia</option>")
            ' Germany's code "de" does not start with the letter of its English name. Searching
            ' these lines for a code by guessing from the name can miss the entry, so search for
            ' the display name instead.
            .Send("<option value=""de""" & IIf(strSelected = "de", " selected=""selected""", "") & ">Germany</option>")
            .Send("<option value=""gh""" & IIf(strSelected = "gh", " selected=""selected""", "") & ">Ghana</option>")
            .Send("<option value=""gi""" & IIf(strSelected = "gi", " selected=""selected""", "") & ">Gibraltar</option>")
            .Send("<option value=""gr""" & IIf(strSelected = "gr", " selected=""selected""", "") & ">Greece</option>")
            .Send("<option value=""gl""" & IIf(strSelected = "gl", " selected=""selected""", "") & ">Greenland</option>")
            .Send("<option value=""gd""" & IIf(strSelected = "gd", " selected=""selected""", "") & ">Grenada</option>")
            .Send("<option value=""gp""" & IIf(strSelected = "gp", " selected=""selected""", "") & ">Guadeloupe</option>")
            .Send("<option value=""gu""" & IIf(strSelected = "gu", " selected=""selected""", "") & ">Guam</option>")
            .Send("<option value=""gt""" & IIf(strSelected = "gt", " selected=""selected""", "") & ">Guatemala</option>")
            .Send("<option value=""gn""" & IIf(strSelected = "gn", " selected=""selected""", "") & ">Guinea</option>")
            .Send("<option value=""gw""" & IIf(strSelected = "gw", " selected=""selected""", "") & ">Guinea-Bissau</option>")
            .Send("<option value=""gy""" & IIf(strSelected = "gy", " selected=""selected""", "") & ">Guyana</option>")
            .Send("<option value=""ht""" & IIf(strSelected = "ht", " selected=""selected""", "") & ">Haiti</option>")
            ' Long names like this one widen the text the browser must fit into the fixed pixel
            ' width set from strWidth. The select's width does not grow with its longest option.
            .Send("<option value=""hm""" & IIf(strSelected = "hm", " selected=""selected""", "") & ">Heard and McDonald Islands</option>")
            .Send("<option value=""hn""" & IIf(strSelected = "hn", " selected=""selected""", "") & ">Honduras</option>")
            .Send("<option value=""hk""" & IIf(strSelected = "hk", " selected=""selected""", "") & ">Hong Kong</option>")
            .Send("<option value=""hu""" & IIf(strSelected = "hu", " selected=""selected""", "") & ">Hungary</option>")
            ' "is" is a VB keyword, but here it is only string content, and the comparison is an
            ' ordinary string equality.
            .Send("<option value=""is""" & IIf(strSelected = "is", " selected=""selected""", "") & ">Iceland</option>")
            .Send("<option value=""in""" & IIf(strSelected = "in", " selected=""selected""", "") & ">India</option>")
            .Send("<option value=""id""" & IIf(strSelected = "id", " selected=""selected""", "") & ">Indonesia</option>")
            .Send("<option value=""ir""" & IIf(strSelected = "ir", " selected=""selected""", "") & ">Iran</option>")
            .Send("<option value=""iq""" & IIf(strSelected = "iq", " selected=""selected""", "") & ">Iraq</option>")
            .Send("<option value=""ie""" & IIf(strSelected = "ie", " selected=""selected""", "") & ">Ireland</option>")
            .Send("<option value=""il""" & IIf(strSelected = "il", " selected=""selected""", "") & ">Israel</option>")
            .Send("<option value=""it""" & IIf(strSelected = "it", " selected=""selected""", "") & ">Italy</option>")
            .Send("<option value=""ci""" & IIf(strSelected = "ci", " selected=""selected""", "") & ">Ivory Coast</option>")
            .Send("<option value=""jm""" & IIf(strSelected = "jm", " selected=""selected""", "") & ">Jamaica</option>")
            .Send("<option value=""jp""" & IIf(strSelected = "jp", " selected=""selected""", "") & ">Japan</option>")
            .Send("<option value=""jo""" & IIf(strSelected = "jo", " selected=""selected""", "") & ">Jordan</option>")
            .Send("<option value=""kz""" & IIf(strSelected = "kz", " selected=""selected""", "") & ">Kazakhstan</option>")
            .Send("<option value=""ke""" & IIf(strSelected = "ke", " selected=""selected""", "") & ">Kenya</option>")
            .Send("<option value=""ki""" & IIf(strSelected = "ki", " selected=""selected""", "") & ">Kiribati</option>")
            ' The comma in "Korea, North" keeps both Korean entries together under K and lets the
            ' second word set their order: North before South.
            .Send("<option value=""kp""" & IIf(strSelected = "kp", " selected=""selected""", "") & ">Korea, North</option>")
            .Send("<option value=""kr""" & IIf(strSelected = "kr", " selected=""selected""", "") & ">Korea, South</option>")
            .Send("<option value=""kw""" & IIf(strSelected = "kw", " selected=""selected""", "") & ">Kuwait</option>")
            .Send("<option value=""kg""" & IIf(strSelected = "kg", " selected=""selected""", "") & ">Kyrgyzstan</option>")
            .Send("<option value=""la""" & IIf(strSelected = "la", " selected=""selected""", "") & ">Laos</option>")
            .Send("<option value=""lv""" & IIf(strSelected = "lv", " selected=""selected""", "") & ">Latvia</option>")
            .Send("<option value=""lb""" & IIf(strSelected = "lb", " selected=""selected""", "") & ">Lebanon</option>")
            .Send("<option value=""ls""" & IIf(strSelected = "ls", " selected=""selected""", "") & ">Lesotho</option>")
            .Send("<option value=""lr""" & IIf(strSelected = "lr", " selected=""selected""", "") & ">Liberia</option>")
            .Send("<option value=""ly""" & IIf(strSelected = "ly", " selected=""selected""", "") & ">Libya</option>")
            .Send("<option value=""li""" & IIf(strSelected = "li", " selected=""selected""", "") & ">Liechtenstein</option>")
            .Send("<option value=""lt""" & IIf(strSelected = "lt", " selected=""selected""", "") & ">Lithuania</option>")
            .Send("<option value=""lu""" & IIf(strSelected = "lu", " selected=""selected""", "") & ">Luxembourg</option>")
            ' Macau sits under M between Luxembourg and Macedonia. Its code "mo" is used both in
            ' the attribute and in the comparison.
            .Send("<option value=""mo""" & IIf(strSelected = "mo", " selected=""selected""", "") & ">Macau</option>")
            ' The comma form used here and for Micronesia puts the distinguishing word first, so
            ' the entry sorts by that word rather than by a leading "Former" or "Federated".
            .Send("<option value=""mk""" & IIf(strSelected = "mk", " selected=""selected""", "") & ">Macedonia, Former Yugoslav Republic</option>")
            .Send("<option value=""mg""" & IIf(strSelected = "mg", " selected=""selected""", "") & ">Madagascar</option>")
            .Send("<option value=""mw""" & IIf(strSelected = "mw", " selected=""selected""", "") & ">Malawi</option>")
            .Send("<option value=""my""" & IIf(strSelected = "my", " selected=""selected""", "") & ">Malaysia</option>")
            .Send("<option value=""mv""" & IIf(strSelected = "mv", " selected=""selected""", "") & ">Maldives</option>")
            .Send("<option value=""ml""" & IIf(strSelected = "ml", " selected=""selected""", "") & ">Mali</option>")
            .Send("<option value=""mt""" & IIf(strSelected = "mt", " selected=""selected""", "") & ">Malta</option>")
            .Send("<option value=""mh""" & IIf(strSelected = "mh", " selected=""selected""", "") & ">Marshall Islands</option>")
            .Send("<option value=""mq""" & IIf(strSelected = "mq", " selected=""selected""", "") & ">Martinique</option>")
            .Send("<option value=""mr""" & IIf(strSelected = "mr", " selected=""selected""", "") & ">Mauritania</option>")
            .Send("<option value=""mu""" & IIf(strSelected = "mu", " selected=""selected""", "") & ">Mauritius</option>")
            .Send("<option value=""yt""" & IIf(strSelected = "yt", " selected=""selected""", "") & ">Mayotte</option>")
            .Send("<option value=""mx""" & IIf(strSelected = "mx", " selected=""selected""", "") & ">Mexico</option>")
            ' The shortest display text is not required; only the first characters set placement.
            ' Micronesia still sits after Mexico and before Moldova.
            .Send("<option value=""fm""" & IIf(strSelected = "fm", " selected=""selected""", "") & ">Micronesia, Federated States of</option>")
            .Send("<option value=""md""" & IIf(strSelected = "md", " selected=""selected""", "") & ">Moldova</option>")
            .Send("<option value=""mc""" & IIf(strSelected = "mc", " selected=""selected""", "") & ">Monaco</option>")
            .Send("<option value=""mn""" & IIf(strSelected = "mn", " selected=""selected""", "") & ">Mongolia</option>")
            .Send("<option value=""ms""" & IIf(strSelected = "ms", " selected=""selected""", "") & ">Montserrat</option>")
            .Send("<option value=""ma""" & IIf(strSelected = "ma", " selected=""selected""", "") & ">Morocco</option>")
            .Send("<option value=""mz""" & IIf(strSelected = "mz", " selected=""selected""", "") & ">Mozambique</option>")
            .Send("<option value=""mm""" & IIf(strSelected = "mm", " selected=""selected""", "") & ">Myanmar</option>")
            .Send("<option value=""na""" & IIf(strSelected = "na", " selected=""selected""", "") & ">Namibia</option>")
            .Send("<option value=""nr""" & IIf(strSelected = "nr", " selected=""selected""", "") & ">Nauru</option>")
            .Send("<option value=""np""" & IIf(strSelected = "np", " selected=""selected""", "") & ">Nepal</option>")
            .Send("<option value=""nl""" & IIf(strSelected = "nl", " selected=""selected""", "") & ">Netherlands</option>")
            ' Netherlands Antilles follows Netherlands because a name that is a prefix of another
            ' sorts first. A new "Netherlands ..." entry belongs after both or between them by the
            ' same rule.
            .Send("<option value=""an""" & IIf(strSelected = "an", " selected=""selected""", "") & ">Netherlands Antilles</option>")
            .Send("<option value=""nc""" & IIf(strSelected = "nc", " selected=""selected""", "") & ">New Caledonia</option>")
            .Send("<option value=""nz""" & IIf(strSelected = "nz", " selected=""selected""", "") & ">New Zealand</option>")
            .Send("<option value=""ni""" & IIf(strSelected = "ni", " selected=""selected""", "") & ">Nicaragua</option>")
            .Send("<option value=""ne""" & IIf(strSelected = "ne", " selected=""selected""", "") & ">Niger</option>")
            .Send("<option value=""ng""" & IIf(strSelected = "ng", " selected=""selected""", "") & ">Nigeria</option>")
            .Send("<option value=""nu""" & IIf(strSelected = "nu", " selected=""selected""", "") & ">Niue</option>")
            .Send("<option value=""nf""" & IIf(strSelected = "nf", " selected=""selected""", "") & ">Norfolk Island</option>")
            ' Northern Mariana Islands uses "mp", which bears no letter-for-letter relation to its
            ' name. Its placement under N comes only from the display text.
            .Send("<option value=""mp""" & IIf(strSelected = "mp", " selected=""selected""", "") & ">Northern Mariana Islands</option>")
            .Send("<option value=""no""" & IIf(strSelected = "no", " selected=""selected""", "") & ">Norway</option>")
            .Send("<option value=""om""" & IIf(strSelected = "om", " selected=""selected""", "") & ">Oman</option>")
            .Send("<option value=""pk""" & IIf(strSelected = "pk", " selected=""selected""", "") & ">Pakistan</option>")
            .Send("<option value=""pw""" & IIf(strSelected = "pw", " selected=""selected""", "") & ">Palau</option>")
            .Send("<option value=""pa""" & IIf(strSelected = "pa", " selected=""selected""", "") & ">Panama</option>")
            .Send("<option value=""pg""" & IIf(strSelected = "pg", " selected=""selected""", "") & ">Papua New Guinea</option>")
            .Send("<option value=""py""" & IIf(strSelected = "py", " selected=""selected""", "") & ">Paraguay</option>")
            .Send("<option value=""pe""" & IIf(strSelected = "pe", " selected=""selected""", "") & ">Peru</option>")
            .Send("<option value=""ph""" & IIf(strSelected = "ph", " selected=""selected""", "") & ">Philippines</option>")
            .Send("<option value=""pn""" & IIf(strSelected = "pn", " selected=""selected""", "") & ">Pitcairn Island</option>")
            .Send("<option value=""pl""" & IIf(strSelected = "pl", " selected=""selected""", "") & ">Poland</option>")
            .Send("<option value=""pt""" & IIf(strSelected = "pt", " selected=""selected""", "") & ">Portugal</option>")
            .Send("<option value=""pr""" & IIf(strSelected = "pr", " selected=""selected""", "") & ">Puerto Rico</option>")
            .Send("<option value=""qa""" & IIf(strSelected = "qa", " selected=""selected""", "") & ">Qatar</option>")
            .Send("<option value=""re""" & IIf(strSelected = "re", " selected=""selected""", "") & ">Reunion</option>")
            .Send("<option value=""ro""" & IIf(strSelected = "ro", " selected=""selected""", "") & ">Romania</option>")
            .Send("<option value=""ru""" & IIf(strSelected = "ru", " selected=""selected""", "") & ">Russia</option>")
            .Send("<option value=""rw""" & IIf(strSelected = "rw", " selected=""selected""", "") & ">Rwanda</option>")
            ' "S. Georgia and S. Sandwich Isls." is placed before "Saint Kitts" because the period
            ' after S sorts ahead of the letter a. The abbreviated and spelled-out Saint forms
            ' therefore fall in different spots.
            .Send("<option value=""gs""" & IIf(strSelected = "gs", " selected=""selected""", "") & ">S. Georgia and S. Sandwich Isls.</option>")
            ' Three Saint entries follow in name order. The letters after "Saint " decide their
            ' order: Kitts, Lucia, Vincent.
            .Send("<option value=""kn""" & IIf(strSelected = "kn", " selected=""selected""", "") & ">Saint Kitts & Nevis</option>")
            .Send("<option value=""lc""" & IIf(strSelected = "lc", " selected=""selected""", "") & ">Saint Lucia</option>")
            .Send("<option value=""vc""" & IIf(strSelected = "vc", " selected=""selected""", "") & ">Saint Vincent and The Grenadines</option>")
            .Send("<option value=""ws""" & IIf(strSelected = "ws", " selected=""selected""", "") & ">Samoa</option>")
            .Send("<option value=""sm""" & IIf(strSelected = "sm", " selected=""selected""", "") & ">San Marino</option>")
            .Send("<option value=""st""" & IIf(strSelected = "st", " selected=""selected""", "") & ">Sao Tome and Principe</option>")
            .Send("<option value=""sa""" & IIf(strSelected = "sa", " selected=""selected""", "") & ">Saudi Arabia</option>")
            .Send("<option value=""sn""" & IIf(strSelected = "sn", " selected=""selected""", "") & ">Senegal</option>")
            .Send("<option value=""sc""" & IIf(strSelected = "sc", " selected=""selected""", "") & ">Seychelles</option>")
            .Send("<option value=""sl""" & IIf(strSelected = "sl", " selected=""selected""", "") & ">Sierra Leone</option>")
            .Send("<option value=""sg""" & IIf(strSelected = "sg", " selected=""selected""", "") & ">Singapore</option>")
            .Send("<option value=""sk""" & IIf(strSelected = "sk", " selected=""selected""", "") & ">Slovakia</option>")
            .Send("<option value=""si""" & IIf(strSelected = "si", " selected=""selected""", "") & ">Slovenia</option>")
            .Send("<option value=""so""" & IIf(strSelected = "so", " selected=""selected""", "") & ">Somalia</option>")
            ' South Africa's code "za" differs from its English initials, which is why the list is
            ' ordered and searched by the display text.
            .Send("<option value=""za""" & IIf(strSelected = "za", " selected=""selected""", "") & ">South Africa</option>")
            ' Spain's stored code is "es", not a form of its English name. Any other part of the
            ' program that checks for Spain must use these same two letters.
            .Send("<option value=""es""" & IIf(strSelected = "es", " selected=""selected""", "") & ">Spain</option>")
            .Send("<option value=""lk""" & IIf(strSelected = "lk", " selected=""selected""", "") & ">Sri Lanka</option>")
            ' St. Helena and St. Pierre sit after Sri Lanka, since "St" sorts after "Sr". They are
            ' apart from the Saint entries higher up, so a search for "Saint" will not show them.
            .Send("<option value=""sh""" & IIf(strSelected = "sh", " selected=""selected""", "") & ">St. Helena</option>")
            .Send("<option value=""pm""" & IIf(strSelected = "pm", " selected=""selected""", "") & ">St. Pierre and Miquelon</option>")
            .Send("<option value=""sd""" & IIf(strSelected = "sd", " selected=""selected""", "") & ">Sudan</option>")
            .Send("<option value=""sr""" & IIf(strSelected = "sr", " selected=""selected""", "") & ">Suriname</option>")
            .Send("<option value=""sj""" & IIf(strSelected = "sj", " selected=""selected""", "") & ">Svalbard and Jan Mayen Islands</option>")
            .Send("<option value=""sz""" & IIf(strSelected = "sz", " selected=""selected""", "") & ">Swaziland</option>")
            .Send("<option value=""se""" & IIf(strSelected = "se", " selected=""selected""", "") & ">Sweden</option>")
            ' Switzerland uses "ch" as both posted value and compared value. The identical literal
            ' appears twice on the line, and both must match for the choice to be restored.
            .Send("<option value=""ch""" & IIf(strSelected = "ch", " selected=""selected""", "") & ">Switzerland</option>")
            .Send("<option value=""sy""" & IIf(strSelected = "sy", " selected=""selected""", "") & ">Syria</option>")
            .Send("<option value=""tw""" & IIf(strSelected = "tw", " selected=""selected""", "") & ">Taiwan</option>")
            .Send("<option value=""tj""" & IIf(strSelected = "tj", " selected=""selected""", "") & ">Tajikistan</option>")
            .Send("<option value=""tz""" & IIf(strSelected = "tz", " selected=""selected""", "") & ">Tanzania</option>")
            .Send("<option value=""th""" & IIf(strSelected = "th", " selected=""selected""", "") & ">Thailand</option>")
            .Send("<option value=""tg""" & IIf(strSelected = "tg", " selected=""selected""", "") & ">Togo</option>")
            .Send("<option value=""tk""" & IIf(strSelected = "tk", " selected=""selected""", "") & ">Tokelau</option>")
            .Send("<option value=""to""" & IIf(strSelected = "to", " selected=""selected""", "") & ">Tonga</option>")
            .Send("<option value=""tt""" & IIf(strSelected = "tt", " selected=""selected""", "") & ">Trinidad and Tobago</option>")
            .Send("<option value=""tn""" & IIf(strSelected = "tn", " selected=""selected""", "") & ">Tunisia</option>")
            .Send("<option value=""tr""" & IIf(strSelected = "tr", " selected=""selected""", "") & ">Turkey</option>")
            .Send("<option value=""tm""" & IIf(strSelected = "tm", " selected=""selected""", "") & ">Turkmenistan</option>")
            .Send("<option value=""tc""" & IIf(strSelected = "tc", " selected=""selected""", "") & ">Turks and Caicos Islands</option>")
            .Send("<option value=""tv""" & IIf(strSelected = "tv", " selected=""selected""", "") & ">Tuvalu</option>")
            ' U.S. Minor Outlying Islands is placed by its own name under U. It is not grouped
            ' with the United States entry fixed at the top of the list.
            .Send("<option value=""um""" & IIf(strSelected = "um", " selected=""selected""", "") & ">U.S. Minor Outlying Islands</option>")
            .Send("<option value=""ug""" & IIf(strSelected = "ug", " selected=""selected""", "") & ">Uganda</option>")
            .Send("<option value=""ua""" & IIf(strSelected = "ua", " selected=""selected""", "") & ">Ukraine</option>")
            ' United Arab Emirates comes directly before United Kingdom by name. Any new "United
            ' ..." entry goes in that run in letter order, except United States, which stays
            ' first.
            .Send("<option value=""ae""" & IIf(strSelected = "ae", " selected=""selected""", "") & ">United Arab Emirates</option>")
            ' The code compared and posted for this entry is "uk", exactly as written. Any stored
            ' value or other code that checks for this country must use the same two letters, or
            ' the selection will not be restored.
            .Send("<option value=""uk""" & IIf(strSelected = "uk", " selected=""selected""", "") & ">United Kingdom</option>")
            ' Uruguay follows United Kingdom by name. The fixed first entry is not repeated here,
            ' so "us" occurs only once in the list.
            .Send("<option value=""uy""" & IIf(strSelected = "uy", " selected=""selected""", "") & ">Uruguay</option>")
            .Send("<option value=""uz""" & IIf(strSelected = "uz", " selected=""selected""", "") & ">Uzbekistan</option>")
            .Send("<option value=""vu""" & IIf(strSelected = "vu", " selected=""selected""", "") & ">Vanuatu</option>")
            .Send("<option value=""va""" & IIf(strSelected = "va", " selected=""selected""", "") & ">Vatican City</option>")
            .Send("<option value=""ve""" & IIf(strSelected = "ve", " selected=""selected""", "") & ">Venezuela</option>")
            .Send("<option value=""vn""" & IIf(strSelected = "vn", " selected=""selected""", "") & ">Vietnam</option>")
            ' Virgin Islands, with "vi", is a different option from British Virgin Islands, with
            ' "vg". Selecting one never marks the other, since each line compares only its own
            ' code.
            .Send("<option value=""vi""" & IIf(strSelected = "vi", " selected=""selected""", "") & ">Virgin Islands</option>")
            .Send("<option value=""wf""" & IIf(strSelected = "wf", " selected=""selected""", "") & ">Wallis and Futuna Islands</option>")
            ' Western Sahara sits near the end of the list. The line keeps the same pattern as
            ' every other entry, one Send with the value, the selection test and the display text.
            .Send("<option value=""eh""" & IIf(strSelected = "eh", " selected=""selected""", "") & ">Western Sahara</option>")
            .Send("<option value=""ye""" & IIf(strSelected = "ye", " selected=""selected""", "") & ">Yemen</option>")
            ' The value attribute on each option is what gets posted and later passed back in as
            ' strSelected. Changing or removing any code here, including entries like this one,
            ' means any value saved under the old code no longer matches. Such a record then
            ' renders with no option selected and shows the first entry instead.
            .Send("<option value=""yu""" & IIf(strSelected = "yu", " selected=""selected""", "") & ">Yugoslavia (Former)</option>")
            ' Zaire, with "zr", remains a selectable option. Records that stored this code keep
            ' rendering with it selected as long as the line is here.
            .Send("<option value=""zr""" & IIf(strSelected = "zr", " selected=""selected""", "") & ">Zaire</option>")
            .Send("<option value=""zm""" & IIf(strSelected = "zm", " selected=""selected""", "") & ">Zambia</option>")
            ' Zimbabwe is the last option sent. A new entry that sorts after it must go between
            ' this line and the closing tag, or it would be emitted outside the select element.
            .Send("<option value=""zw""" & IIf(strSelected = "zw", " selected=""selected""", "") & ">Zimbabwe</option>")
            ' The closing tag must be the last thing sent before HTMLsource is read. Anything sent
            ' after it would fall outside the select element.
            .Send("</select>")
            ' The builder's accumulated text is returned as is, with every Send call above in
            ' order. The option order in the page is exactly the order of the lines in this
            ' method.
            Return .HTMLsource
        End With
    End Function


#End Region
End Class
End Namespace
