' Builds the HTML for a state or province dropdown as a string, for a form field named State. The
' one function picks an option list by a short country code and marks the option whose value
' equals the saved choice as selected. Codes "br", "nz", "ca" and "nl" each get their own list,
' and every other code falls through to one default list. Each call takes the same path: open the
' select, add a placeholder, add one list, close the select, and return the collected markup.
Namespace JalveTec
Partial Public Class clsComponent

#Region "States List"
    '**************************************************************
    '       Name: insStateList
    'Description: Prints the list of states or prints a text box with 
    '             state text.
    '**************************************************************
    Public Function insStateList(ByRef strSelected As String, ByVal strCountry As String, ByRef strWidth As String) As String

        Dim myBlock As New StringBlock

        ' An empty country code is turned into "us" before the list is chosen. VB treats a Nothing
        ' string as equal to "" here, so a null country takes the same path.
        Select Case strCountry
            Case ""
                ' The change only affects the local copy, because strCountry is ByVal. No Case
                ' below tests "us", so this value reaches Case Else the same way any unmatched
                ' code such as "fr" would.
                strCountry = "us"
        End Select

        ' strWidth is placed straight into the inline style with "px" appended, so it should be a
        ' bare number. For example, "200" gives style="width:200px". The name State is the form
        ' field under which the chosen value is posted back.
        myBlock.Send("<select name=""State"" style=""width:" & strWidth & "px"" class=""Dropdown"">")
        ' The placeholder option is written before any country list and has an empty value. When
        ' strSelected matches nothing below, no option carries the selected attribute, so the
        ' browser shows this first entry and an untouched form posts an empty State.
        myBlock.Send("<option value="""">" & LangText("Choose One...") & "</option>")
        ' Matching uses the exact codes in the Case lines. Only these four codes get a non-default
        ' list, and any other value gets the long list under Case Else.
        Select Case strCountry
            ' In every list, each option's value and its visible text are the same string. The
            ' state name itself is what gets posted and later compared against strSelected.
            Case "br"
                ' Every option follows the same pattern. IIf adds selected="selected" only when
                ' strSelected equals the option's value exactly, including spaces and capitals.
                ' For example, strSelected "Acre" marks this line, while "acre" or "Acre " marks
                ' none and leaves the placeholder showing.
                myBlock.Send("<option value=""Acre""" & IIf(strSelected = "Acre", " selected=""selected""", "") & ">Acre</option>")
                myBlock.Send("<option value=""Alagoas""" & IIf(strSelected = "Alagoas", " selected=""selected""", "") & ">Alagoas</option>")
                myBlock.Send("<option value=""Amapa""" & IIf(strSelected = "Amapa", " selected=""selected""", "") & ">Amapa</option>")
                myBlock.Send("<option value=""Amazonas""" & IIf(strSelected = "Amazonas", " selected=""selected""", "") & ">Amazonas</option>")
                myBlock.Send("<option value=""Bahia""" & IIf(strSelected = "Bahia", " selected=""selected""", "") & ">Bahia</option>")
                myBlock.Send("<option value=""Ceara""" & IIf(strSelected = "Ceara", " selected=""selected""", "") & ">Ceara</option>")
                ' Names with spaces, such as "Distrito Federal", must be saved and passed back
                ' with that exact spacing, or the saved choice will not be re-selected.
                myBlock.Send("<option value=""Distrito Federal""" & IIf(strSelected = "Distrito Federal", " selected=""selected""", "") & ">Distrito Federal</option>")
                myBlock.Send("<option value=""Espirito Santo""" & IIf(strSelected = "Espirito Santo", " selected=""selected""", "") & ">Espirito Santo</option>")
                myBlock.Send("<option value=""Goias""" & IIf(strSelected = "Goias", " selected=""selected""", "") & ">Goias</option>")
                myBlock.Send("<option value=""Maranhao""" & IIf(strSelected = "Maranhao", " selected=""selected""", "") & ">Maranhao</option>")
                myBlock.Send("<option value=""Mato Grosso""" & IIf(strSelected = "Mato Grosso", " selected=""selected""", "") & ">Mato Grosso</option>")
                myBlock.Send("<option value=""Mato Grosso Do Sul""" & IIf(strSelected = "Mato Grosso Do Sul", " selected=""selected""", "") & ">Mato Grosso Do Sul</option>")
                myBlock.Send("<option value=""Minas Gerais""" & IIf(strSelected = "Minas Gerais", " selected=""selected""", "") & ">Minas Gerais</option>")
                myBlock.Send("<option value=""Para""" & IIf(strSelected = "Para", " selected=""selected""", "") & ">Para</option>")
                myBlock.Send("<option value=""Paraiba""" & IIf(strSelected = "Paraiba", " selected=""selected""", "") & ">Paraiba</option>")
                myBlock.Send("<option value=""Parana""" & IIf(strSelected = "Parana", " selected=""selected""", "") & ">Parana</option>")
                myBlock.Send("<option value=""Pernambuco""" & IIf(strSelected = "Pernambuco", " selected=""selected""", "") & ">Pernambuco</option>")
                myBlock.Send("<option value=""Piaui""" & IIf(strSelected = "Piaui", " selected=""selected""", "") & ">Piaui</option>")
                ' In these Brazilian names the words after the first are capitalised, as in "Rio
                ' De Janeiro". A stored value written "Rio de Janeiro" would not match.
                myBlock.Send("<option value=""Rio De Janeiro""" & IIf(strSelected = "Rio De Janeiro", " selected=""selected""", "") & ">Rio De Janeiro</option>")
                myBlock.Send("<option value=""Rio Grande Do Norte""" & IIf(strSelected = "Rio Grande Do Norte", " selected=""selected""", "") & ">Rio Grande Do Norte</option>")
                myBlock.Send("<option value=""Rio Grande Do Sul""" & IIf(strSelected = "Rio Grande Do Sul", " selected=""selected""", "") & ">Rio Grande Do Sul</option>")
                myBlock.Send("<option value=""Rondonia""" & IIf(strSelected = "Rondonia", " selected=""selected""", "") & ">Rondonia</option>")
                myBlock.Send("<option value=""Roraima""" & IIf(strSelected = "Roraima", " selected=""selected""", "") & ">Roraima</option>")
                myBlock.Send("<option value=""Santa Catarina""" & IIf(strSelected = "Santa Catarina", " selected=""selected""", "") & ">Santa Catarina</option>")
                myBlock.Send("<option value=""Sao Paulo""" & IIf(strSelected = "Sao Paulo", " selected=""selected""", "") & ">Sao Paulo</option>")
                myBlock.Send("<option value=""Sergipe""" & IIf(strSelected = "Sergipe", " selected=""selected""", "") & ">Sergipe</option>")
                ' This is the last Brazilian entry. Adding a state means copying one Send line,
                ' keeping value, comparison and label identical, and putting it where it should
                ' appear in the order.
                myBlock.Send("<option value=""Tocantins""" & IIf(strSelected = "Tocantins", " selected=""selected""", "") & ">Tocantins</option>")
            ' The New Zealand entries are not alphabetical. The dropdown shows them exactly in the
            ' order these Send calls run.
            Case "nz"
                ' Every entry in this list, like those in the other lists, compares against the
                ' same strSelected, so at most one option in a list can match a given saved value.
                myBlock.Send("<option value=""Northland""" & IIf(strSelected = "Northland", " selected=""selected""", "") & ">Northland</option>")
                myBlock.Send("<option value=""Auckland""" & IIf(strSelected = "Auckland", " selected=""selected""", "") & ">Auckland</option>")
                myBlock.Send("<option value=""Coromandel""" & IIf(strSelected = "Coromandel", " selected=""selected""", "") & ">Coromandel</option>")
                myBlock.Send("<option value=""Waikato""" & IIf(strSelected = "Waikato", " selected=""selected""", "") & ">Waikato</option>")
                myBlock.Send("<option value=""Bay of Plenty""" & IIf(strSelected = "Bay of Plenty", " selected=""selected""", "") & ">Bay of Plenty</option>")
                myBlock.Send("<option value=""Gisborne""" & IIf(strSelected = "Gisborne", " selected=""selected""", "") & ">Gisborne</option>")
                myBlock.Send("<option value=""Taranaki""" & IIf(strSelected = "Taranaki", " selected=""selected""", "") & ">Taranaki</option>")
                myBlock.Send("<option value=""Central North Island""" & IIf(strSelected = "Central North Island", " selected=""selected""", "") & ">Central North Island</option>")
                myBlock.Send("<option value=""Hawkes Bay""" & IIf(strSelected = "Hawkes Bay", " selected=""selected""", "") & ">Hawkes Bay</option>")
                ' The value includes the " / " separator, so the saved choice must keep it to
                ' match. For example, "Manawatu/Wanganui" with no spaces selects nothing.
                myBlock.Send("<option value=""Manawatu / Wanganui""" & IIf(strSelected = "Manawatu / Wanganui", " selected=""selected""", "") & ">Manawatu / Wanganui</option>")
                myBlock.Send("<option value=""Wairarapa""" & IIf(strSelected = "Wairarapa", " selected=""Wairarapa""", "") & ">Wairarapa</option>")
                myBlock.Send("<option value=""Wellington""" & IIf(strSelected = "Wellington", " selected=""selected""", "") & ">Wellington</option>")
                myBlock.Send("<option value=""Nelson & Bays""" & IIf(strSelected = "Nelson & Bays", " selected=""selected""", "") & ">Nelson & Bays</option>")
                myBlock.Send("<option value=""Marlborough""" & IIf(strSelected = "Marlborough", " selected=""selected""", "") & ">Marlborough</option>")
                myBlock.Send("<option value=""West Coast""" & IIf(strSelected = "West Coast", " selected=""selected""", "") & ">West Coast</option>")
                myBlock.Send("<option value=""Canterbury""" & IIf(strSelected = "Canterbury", " selected=""selected""", "") & ">Canterbury</option>")
                myBlock.Send("<option value=""Otago""" & IIf(strSelected = "Otago", " selected=""selected""", "") & ">Otago</option>")
                myBlock.Send("<option value=""Central Otago / Lakes""" & IIf(strSelected = "Central Otago / Lakes", " selected=""selected""", "") & ">Central Otago / Lakes</option>")
                myBlock.Send("<option value=""Southland""" & IIf(strSelected = "Southland", " selected=""selected""", "") & ">Southland</option>")
            ' The Canadian entries are also in a fixed, non-alphabetical order taken from the
            ' sequence of Send calls.
            Case "ca"
                ' "British Columbia" also appears in the default list. A saved value of "British
                ' Columbia" is therefore re-selected whether the country is "ca" or an unmatched
                ' code.
                myBlock.Send("<option value=""British Columbia""" & IIf(strSelected = "British Columbia", " selected=""selected""", "") & ">British Columbia</option>")
                myBlock.Send("<option value=""Alberta""" & IIf(strSelected = "Alberta", " selected=""selected""", "") & ">Alberta</option>")
                myBlock.Send("<option value=""Saskatchewan""" & IIf(strSelected = "Saskatchewan", " selected=""selected""", "") & ">Saskatchewan</option>")
                myBlock.Send("<option value=""Manitoba""" & IIf(strSelected = "Manitoba", " selected=""selected""", "") & ">Manitoba</option>")
                myBlock.Send("<option value=""Ontario""" & IIf(strSelected = "Ontario", " selected=""selected""", "") & ">Ontario</option>")
                myBlock.Send("<option value=""Quebec""" & IIf(strSelected = "Quebec", " selected=""selected""", "") & ">Quebec</option>")
                myBlock.Send("<option value=""New Brunswick""" & IIf(strSelected = "New Brunswick", " selected=""selected""", "") & ">New Brunswick</option>")
                myBlock.Send("<option value=""Nova Scotia""" & IIf(strSelected = "Nova Scotia", " selected=""selected""", "") & ">Nova Scotia</option>")
                ' This entry's value is the short form "PEI", so the stored value must be exactly
                ' "PEI".
                myBlock.Send("<option value=""PEI""" & IIf(strSelected = "PEI", " selected=""selected""", "") & ">PEI</option>")
                myBlock.Send("<option value=""Newfoundland""" & IIf(strSelected = "Newfoundland", " selected=""selected""", "") & ">Newfoundland</option>")
                myBlock.Send("<option value=""Yukon""" & IIf(strSelected = "Yukon", " selected=""selected""", "") & ">Yukon</option>")
                ' "North West Territories" and "Nunavut" are written the same way here and in the
                ' default list, so a saved value stays selectable under both.
                myBlock.Send("<option value=""North West Territories""" & IIf(strSelected = "North West Territories", " selected=""selected""", "") & ">North West Territories</option>")
                myBlock.Send("<option value=""Nunavut""" & IIf(strSelected = "Nunavut", " selected=""selected""", "") & ">Nunavut</option>")
            ' The Netherlands list uses English names for some provinces, such as North Brabant
            ' and South Holland. Saved values must use these spellings.
            Case "nl"
                ' Entries run mostly alphabetically, but South Holland is placed last.
                myBlock.Send("<option value=""Drenthe""" & IIf(strSelected = "Drenthe", " selected=""selected""", "") & ">Drenthe</option>")
                myBlock.Send("<option value=""Flevoland""" & IIf(strSelected = "Flevoland", " selected=""selected""", "") & ">Flevoland</option>")
                myBlock.Send("<option value=""Friesland""" & IIf(strSelected = "Friesland", " selected=""selected""", "") & ">Friesland</option>")
                myBlock.Send("<option value=""Gelderland""" & IIf(strSelected = "Gelderland", " selected=""selected""", "") & ">Gelderland</option>")
                myBlock.Send("<option value=""Groningen""" & IIf(strSelected = "Groningen", " selected=""selected""", "") & ">Groningen</option>")
                myBlock.Send("<option value=""Limburg""" & IIf(strSelected = "Limburg", " selected=""selected""", "") & ">Limburg</option>")
                myBlock.Send("<option value=""North Brabant""" & IIf(strSelected = "North Brabant", " selected=""selected""", "") & ">North Brabant</option>")
                myBlock.Send("<option value=""North Holland""" & IIf(strSelected = "North Holland", " selected=""selected""", "") & ">North Holland</option>")
                myBlock.Send("<option value=""Overijssel""" & IIf(strSelected = "Overijssel", " selected=""selected""", "") & ">Overijssel</option>")
                myBlock.Send("<option value=""Utrecht""" & IIf(strSelected = "Utrecht", " selected=""selected""", "") & ">Utrecht</option>")
                myBlock.Send("<option value=""Zeeland""" & IIf(strSelected = "Zeeland", " selected=""selected""", "") & ">Zeeland</option>")
                myBlock.Send("<option value=""South Holland""" & IIf(strSelected = "South Holland", " selected=""selected""", "") & ">South Holland</option>")
            ' This list is reached for the defaulted "us", for any unlisted code, and for codes
            ' that differ in any character from the four tested above.
            Case Else
                ' The default list starts with the states in alphabetical order from Alabama to
                ' Wyoming. A handful of further entries are appended after them.
                myBlock.Send("<option value=""Alabama""" & IIf(strSelected = "Alabama", " selected=""selected""", "") & ">Alabama</option>")
                myBlock.Send("<option value=""Alaska""" & IIf(strSelected = "Alaska", " selected=""selected""", "") & ">Alaska</option>")
                myBlock.Send("<option value=""Arizona""" & IIf(strSelected = "Arizona", " selected=""selected""", "") & ">Arizona</option>")
                myBlock.Send("<option value=""Arkansas""" & IIf(strSelected = "Arkansas", " selected=""selected""", "") & ">Arkansas</option>")
                myBlock.Send("<option value=""California""" & IIf(strSelected = "California", " selected=""selected""", "") & ">California</option>")
                myBlock.Send("<option value=""Colorado""" & IIf(strSelected = "Colorado", " selected=""selected""", "") & ">Colorado</option>")
                myBlock.Send("<option value=""Connecticut""" & IIf(strSelected = "Connecticut", " selected=""selected""", "") & ">Connecticut</option>")
                myBlock.Send("<option value=""Delaware""" & IIf(strSelected = "Delaware", " selected=""selected""", "") & ">Delaware</option>")
                ' "District of Columbia" sits in alphabetical position among the states, with a
                ' lower-case "of" that stored values must repeat.
                myBlock.Send("<option value=""District of Columbia""" & IIf(strSelected = "District of Columbia", " selected=""selected""", "") & ">District of Columbia</option>")
                myBlock.Send("<option value=""Florida""" & IIf(strSelected = "Florida", " selected=""selected""", "") & ">Florida</option>")
                myBlock.Send("<option value=""Georgia""" & IIf(strSelected = "Georgia", " selected=""selected""", "") & ">Georgia</option>")
                myBlock.Send("<option value=""Hawaii""" & IIf(strSelected = "Hawaii", " selected=""selected""", "") & ">Hawaii</option>")
                myBlock.Send("<option value=""Idaho""" & IIf(strSelected = "Idaho", " selected=""selected""", "") & ">Idaho</option>")
                myBlock.Send("<option value=""Illinois""" & IIf(strSelected = "Illinois", " selected=""selected""", "") & ">Illinois</option>")
                myBlock.Send("<option value=""Indiana""" & IIf(strSelected = "Indiana", " selected=""selected""", "") & ">Indiana</option>")
                myBlock.Send("<option value=""Iowa""" & IIf(strSelected = "Iowa", " selected=""selected""", "") & ">Iowa</option>")
                myBlock.Send("<option value=""Kansas""" & IIf(strSelected = "Kansas", " selected=""selected""", "") & ">Kansas</option>")
                myBlock.Send("<option value=""Kentucky""" & IIf(strSelected = "Kentucky", " selected=""selected""", "") & ">Kentucky</option>")
                myBlock.Send("<option value=""Louisiana""" & IIf(strSelected = "Louisiana", " selected=""selected""", "") & ">Louisiana</option>")
                myBlock.Send("<option value=""Maine""" & IIf(strSelected = "Maine", " selected=""selected""", "") & ">Maine</option>")
                myBlock.Send("<option value=""Maryland""" & IIf(strSelected = "Maryland", " selected=""selected""", "") & ">Maryland</option>")
                myBlock.Send("<option value=""Massachusetts""" & IIf(strSelected = "Massachusetts", " selected=""selected""", "") & ">Massachusetts</option>")
                myBlock.Send("<option value=""Michigan""" & IIf(strSelected = "Michigan", " selected=""selected""", "") & ">Michigan</option>")
                myBlock.Send("<option value=""Minnesota""" & IIf(strSelected = "Minnesota", " selected=""selected""", "") & ">Minnesota</option>")
                myBlock.Send("<option value=""Mississippi""" & IIf(strSelected = "Mississippi", " selected=""selected""", "") & ">Mississippi</option>")
                myBlock.Send("<option value=""Missouri""" & IIf(strSelected = "Missouri", " selected=""selected""", "") & ">Missouri</option>")
                myBlock.Send("<option value=""Montana""" & IIf(strSelected = "Montana", " selected=""selected""", "") & ">Montana</option>")
                myBlock.Send("<option value=""Nebraska""" & IIf(strSelected = "Nebraska", " selected=""selected""", "") & ">Nebraska</option>")
                myBlock.Send("<option value=""Nevada""" & IIf(strSelected = "Nevada", " selected=""selected""", "") & ">Nevada</option>")
                myBlock.Send("<option value=""New Hampshire""" & IIf(strSelected = "New Hampshire", " selected=""selected""", "") & ">New Hampshire</option>")
                myBlock.Send("<option value=""New Jersey""" & IIf(strSelected = "New Jersey", " selected=""selected""", "") & ">New Jersey</option>")
                myBlock.Send("<option value=""New Mexico""" & IIf(strSelected = "New Mexico", " selected=""selected""", "") & ">New Mexico</option>")
                myBlock.Send("<option value=""New York""" & IIf(strSelected = "New York", " selected=""selected""", "") & ">New York</option>")
                myBlock.Send("<option value=""North Carolina""" & IIf(strSelected = "North Carolina", " selected=""selected""", "") & ">North Carolina</option>")
                myBlock.Send("<option value=""North Dakota""" & IIf(strSelected = "North Dakota", " selected=""selected""", "") & ">North Dakota</option>")
                myBlock.Send("<option value=""Ohio""" & IIf(strSelected = "Ohio", " selected=""selected""", "") & ">Ohio</option>")
                myBlock.Send("<option value=""Oklahoma""" & IIf(strSelected = "Oklahoma", " selected=""selected""", "") & ">Oklahoma</option>")
                myBlock.Send("<option value=""Oregon""" & IIf(strSelected = "Oregon", " selected=""selected""", "") & ">Oregon</option>")
                myBlock.Send("<option value=""Pennsylvania""" & IIf(strSelected = "Pennsylvania", " selected=""selected""", "") & ">Pennsylvania</option>")
                myBlock.Send("<option value=""Rhode Island""" & IIf(strSelected = "Rhode Island", " selected=""selected""", "") & ">Rhode Island</option>")
                myBlock.Send("<option value=""South Carolina""" & IIf(strSelected = "South Carolina", " selected=""selected""", "") & ">South Carolina</option>")
                myBlock.Send("<option value=""South Dakota""" & IIf(strSelected = "South Dakota", " selected=""selected""", "") & ">South Dakota</option>")
                myBlock.Send("<option value=""Tennessee""" & IIf(strSelected = "Tennessee", " selected=""selected""", "") & ">Tennessee</option>")
                myBlock.Send("<option value=""Texas""" & IIf(strSelected = "Texas", " selected=""selected""", "") & ">Texas</option>")
                myBlock.Send("<option value=""Utah""" & IIf(strSelected = "Utah", " selected=""selected""", "") & ">Utah</option>")
                myBlock.Send("<option value=""Vermont""" & IIf(strSelected = "Vermont", " selected=""selected""", "") & ">Vermont</option>")
                myBlock.Send("<option value=""Virginia""" & IIf(strSelected = "Virginia", " selected=""selected""", "") & ">Virginia</option>")
                myBlock.Send("<option value=""Washington""" & IIf(strSelected = "Washington", " selected=""selected""", "") & ">Washington</option>")
                myBlock.Send("<option value=""West Virginia""" & IIf(strSelected = "West Virginia", " selected=""selected""", "") & ">West Virginia</option>")
                myBlock.Send("<option value=""Wisconsin""" & IIf(strSelected = "Wisconsin", " selected=""selected""", "") & ">Wisconsin</option>")
                ' Wyoming ends the alphabetical run. The entries after it are added in their own
                ' fixed order.
                myBlock.Send("<option value=""Wyoming""" & IIf(strSelected = "Wyoming", " selected=""selected""", "") & ">Wyoming</option>")
                ' After the states, the list adds British Columbia, North West Territories,
                ' Nunavut, Puerto Rico, Guam, The Virgin Islands and UK. Each uses the same
                ' selected test, so a saved value such as "Guam" is re-selected under any country
                ' code that reaches this branch.
                myBlock.Send("<option value=""British Columbia""" & IIf(strSelected = "British Columbia", " selected=""selected""", "") & ">British Columbia</option>")
                myBlock.Send("<option value=""North West Territories""" & IIf(strSelected = "North West Territories", " selected=""selected""", "") & ">North West Territories</option>")
                myBlock.Send("<option value=""Nunavut""" & IIf(strSelected = "Nunavut", " selected=""selected""", "") & ">Nunavut</option>")
                ' The last entries follow the same value-equals-label rule, so "Puerto Rico" and
                ' "The Virgin Islands" must be stored exactly as written, including "The".
                myBlock.Send("<option value=""Puerto Rico""" & IIf(strSelected = "Puerto Rico", " selected=""selected""", "") & ">Puerto Rico</option>")
                myBlock.Send("<option value=""Guam""" & IIf(strSelected = "Guam", " selected=""selected""", "") & ">Guam</option>")
                myBlock.Send("<option value=""The Virgin Islands""" & IIf(strSelected = "The Virgin Islands", " selected=""selected""", "") & ">The Virgin Islands</option>")
                ' This is the final option of the default list. New entries placed after it appear
                ' at the bottom of the dropdown.
                myBlock.Send("<option value=""UK""" & IIf(strSelected = "UK", " selected=""selected""", "") & ">UK</option>")

        End Select

        ' The closing tag is sent after whichever branch ran, so every return value is one
        ' complete select element holding the placeholder plus exactly one country's list.
        myBlock.Send("</select>")

        ' Assigning to the function name sets the return value. The result is the markup gathered
        ' by myBlock, and strSelected and strWidth are left unchanged even though they are passed
        ' ByRef.
        insStateList = myBlock.HTMLsource

    End Function
#End Region

End Class
End Namespace
