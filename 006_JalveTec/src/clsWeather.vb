Imports System.Web
Imports System.Web.Mail
Imports System.Xml

''' <summary>
''' Builds the weather page as an HTML string. It renders a location form, then appends a forecast
''' taken from a remote RSS feed once a location is known from the request or from the user's stored
''' profile.
''' </summary>
Public Class clsWeather
    Dim control As New clsDBOpen
    ''' <summary>
    ''' The shared helper used for every module setting, request value, user profile lookup and HTML
    ''' fragment in this class.
    ''' </summary>
    Dim component As New clsFunctions
    ''' <summary>
    ''' Identifies this module to component.Setup, so that the enable switch is read from this
    ''' module's settings.
    ''' </summary>
    Const GetModuleID As Long = 55

    ''' <summary>
    ''' Returns the full page markup. It is the error markup alone when the module is off, the form
    ''' alone when no location is known, and the form followed by the DisplayWeather output
    ''' otherwise.
    ''' </summary>
    Public Function USR_Weather_Main() As String
        Dim objStringBlock As New StringBlock
        Dim strWeather As String = ""

        ' Any value other than exactly "Enable" ends the method with error 200's markup, before
        ' any form is built.
        If component.Setup(GetModuleID, "WeatherEnable") <> "Enable" Then
            USR_Weather_Main = component.Error_Show(200)
            Exit Function
        End If

        ' The Display button added at the end submits document.frmWeather by script, so it depends
        ' on a form with that name being on the page.
        objStringBlock.Send(component.startFieldset("weather.aspx", "Weather Forecast", "Weather", True, False, "", True))

        ' Non-Dutch sites get a free-text postal code box. A posted value is shown back first;
        ' otherwise the box is prefilled from the user's stored ZipCode. This test and the one
        ' below exclude each other, so exactly one kind of input is rendered.
        If component.GetSiteLanguage <> "NL-NL" Then
            objStringBlock.Send(component.makeLabel("Postal Code"))
            If component.Request("ZipCode") <> "" Then
                objStringBlock.Send(component.insTextbox("ZipCode", "100", "12", component.Request("ZipCode")) & "<br/>")
            Else
                objStringBlock.Send(component.insTextbox("ZipCode", "100", "12", component.GetUserInformation("ZipCode")) & "<br/>")
            End If
        End If

        If component.GetSiteLanguage = "NL-NL" Then
            objStringBlock.Send(component.makeLabel("City/Town"))

            ' Dutch sites pick from a fixed list posted as NL. Each option value is passed
            ' unchanged to DisplayWeather as the location.
            objStringBlock.Send("<select name=""NL"">")
            ' Each option compares itself with the posted NL value so the choice stays selected
            ' after submitting. With nothing posted, no option is marked and the browser shows the
            ' first one.
            objStringBlock.Send("<option value=""NLXX0003""" & IIf(component.Request("NL") = "NLXX0003", " selected=""selected""", "") & ">Drenthe, Assen</option>")
            objStringBlock.Send("<option value=""NLXX0031""" & IIf(component.Request("NL") = "NLXX0031", " selected=""selected""", "") & ">Drenthe, Hoogeveen</option>")
            objStringBlock.Send("<option value=""NLXX0034""" & IIf(component.Request("NL") = "NLXX0034", " selected=""selected""", "") & ">Flevoland, Emmeloord</option>")
            objStringBlock.Send("<option value=""NLXX0032""" & IIf(component.Request("NL") = "NLXX0032", " selected=""selected""", "") & ">Flevoland, Lelystad</option>")
            objStringBlock.Send("<option value=""NLXX0029""" & IIf(component.Request("NL") = "NLXX0029", " selected=""selected""", "") & ">Friesland, Drachten</option>")
            objStringBlock.Send("<option value=""NLXX0012""" & IIf(component.Request("NL") = "NLXX0012", " selected=""selected""", "") & ">Friesland, Leeuwarden</option>")
            objStringBlock.Send("<option value=""NLXX0039""" & IIf(component.Request("NL") = "NLXX0039", " selected=""selected""", "") & ">Friesland, Vlieland Island</option>")
            objStringBlock.Send("<option value=""NLXX0028""" & IIf(component.Request("NL") = "NLXX0028", " selected=""selected""", "") & ">Gelderland, Ede</option>")
            objStringBlock.Send("<option value=""NLXX0033""" & IIf(component.Request("NL") = "NLXX0033", " selected=""selected""", "") & ">Gelderland, Uddel</option>")
            objStringBlock.Send("<option value=""NLXX0037""" & IIf(component.Request("NL") = "NLXX0037", " selected=""selected""", "") & ">Gelderland, Voorst</option>")
            objStringBlock.Send("<option value=""NLXX0009""" & IIf(component.Request("NL") = "NLXX0009", " selected=""selected""", "") & ">Groningen, Groningen</option>")
            objStringBlock.Send("<option value=""NLXX0036""" & IIf(component.Request("NL") = "NLXX0036", " selected=""selected""", "") & ">Groningen, Stadskanaal</option>")
            objStringBlock.Send("<option value=""NLXX0014""" & IIf(component.Request("NL") = "NLXX0014", " selected=""selected""", "") & ">Limburg, Maastricht</option>")
            objStringBlock.Send("<option value=""NLXX0040""" & IIf(component.Request("NL") = "NLXX0040", " selected=""selected""", "") & ">North Brabant, Bergen op Zoom</option>")
            objStringBlock.Send("<option value=""NLXX0004""" & IIf(component.Request("NL") = "NLXX0004", " selected=""selected""", "") & ">North Brabant, Breda</option>")
            objStringBlock.Send("<option value=""NLXX0007""" & IIf(component.Request("NL") = "NLXX0007", " selected=""selected""", "") & ">North Brabant, Eindhoven</option>")
            objStringBlock.Send("<option value=""NLXX0026""" & IIf(component.Request("NL") = "NLXX0026", " selected=""selected""", "") & ">North Brabant, Gilze</option>")
            objStringBlock.Send("<option value=""NLXX0035""" & IIf(component.Request("NL") = "NLXX0035", " selected=""selected""", "") & ">North Brabant, Hoeven</option>")
            objStringBlock.Send("<option value=""NLXX0017""" & IIf(component.Request("NL") = "NLXX0017", " selected=""selected""", "") & ">North Brabant, Tilburg</option>")
            objStringBlock.Send("<option value=""NLXX0038""" & IIf(component.Request("NL") = "NLXX0038", " selected=""selected""", "") & ">North Brabant, Volkel</option>")
            objStringBlock.Send("<option value=""NLXX0001""" & IIf(component.Request("NL") = "NLXX0001", " selected=""selected""", "") & ">North Holland, Alkmaar</option>")
            objStringBlock.Send("<option value=""NLXX0002""" & IIf(component.Request("NL") = "NLXX0002", " selected=""selected""", "") & ">North Holland, Amsterdam</option>")
            objStringBlock.Send("<option value=""NLXX0010""" & IIf(component.Request("NL") = "NLXX0010", " selected=""selected""", "") & ">North Holland, Haarlem</option>")
            objStringBlock.Send("<option value=""NLXX0011""" & IIf(component.Request("NL") = "NLXX0011", " selected=""selected""", "") & ">North Holland, Hilversum</option>")
            objStringBlock.Send("<option value=""NLXX0042""" & IIf(component.Request("NL") = "NLXX0042", " selected=""selected""", "") & ">North Holland, Hoorn</option>")
            objStringBlock.Send("<option value=""NLXX0023""" & IIf(component.Request("NL") = "NLXX0023", " selected=""selected""", "") & ">Overyssel, Enschede Twente</option>")
            objStringBlock.Send("<option value=""NLXX0005""" & IIf(component.Request("NL") = "NLXX0005", " selected=""selected""", "") & ">Zuid Holland, Delft</option>")
            objStringBlock.Send("<option value=""NLXX0006""" & IIf(component.Request("NL") = "NLXX0006", " selected=""selected""", "") & ">Zuid Holland, Dordrecht</option>")
            objStringBlock.Send("<option value=""NLXX0008""" & IIf(component.Request("NL") = "NLXX0008", " selected=""selected""", "") & ">Zuid Holland, Gouda</option>")
            objStringBlock.Send("<option value=""NLXX0025""" & IIf(component.Request("NL") = "NLXX0025", " selected=""selected""", "") & ">Zuid Holland, Hoek van Holland</option>")
            objStringBlock.Send("<option value=""NLXX0013""" & IIf(component.Request("NL") = "NLXX0013", " selected=""selected""", "") & ">Zuid Holland, Leiden</option>")
            objStringBlock.Send("<option value=""NLXX0015""" & IIf(component.Request("NL") = "NLXX0015", " selected=""selected""", "") & ">Zuid Holland, Rotterdam</option>")
            objStringBlock.Send("<option value=""NLXX0016""" & IIf(component.Request("NL") = "NLXX0016", " selected=""selected""", "") & ">Zuid Holland, The Hague</option>")
            objStringBlock.Send("<option value=""NLXX0019""" & IIf(component.Request("NL") = "NLXX0019", " selected=""selected""", "") & ">Zuid Holland, Vlaardingen</option>")
            objStringBlock.Send("<option value=""NLXX0020""" & IIf(component.Request("NL") = "NLXX0020", " selected=""selected""", "") & ">Zuid Holland, Wassenaar</option>")
            objStringBlock.Send("<option value=""NLXX0022""" & IIf(component.Request("NL") = "NLXX0022", " selected=""selected""", "") & ">Utrecht, Groenekan</option>")
            objStringBlock.Send("<option value=""NLXX0018""" & IIf(component.Request("NL") = "NLXX0018", " selected=""selected""", "") & ">Utrecht, Utrecht</option>")
            objStringBlock.Send("<option value=""NLXX0024""" & IIf(component.Request("NL") = "NLXX0024", " selected=""selected""", "") & ">Zeeland, Flushing</option>")
            objStringBlock.Send("</select>")
        End If

        ' Submits the form from script rather than with a native submit button.
        objStringBlock.Send(component.FieldsetButtons("javascript:document.frmWeather.submit()", False, "Display"))
        objStringBlock.Send(component.endFieldset)


        ' A forecast is fetched only when some location exists. A returning user with a stored
        ' ZipCode sees it without submitting anything.
        If component.Request("ZipCode") <> "" Or _
        component.GetUserInformation("ZipCode") <> "" Or _
        component.Request("NL") <> "" Then
            ' Precedence is NL, then the posted ZipCode, then the stored ZipCode. For example,
            ' NL=NLXX0002 with ZipCode=12345 also posted gives strWeather = "NLXX0002". The NL
            ' check does not depend on site language, so a request carrying NL wins on any site.
            If component.Request("NL") <> "" Then
                strWeather = component.Request("NL")
            Else
                If component.Request("ZipCode") <> "" Then
                    strWeather = component.Request("ZipCode")
                Else
                    strWeather = component.GetUserInformation("ZipCode")
                End If
            End If

            objStringBlock.Send(DisplayWeather(strWeather))
        End If

        USR_Weather_Main = objStringBlock.HTMLsource
    End Function

    ''' <summary>
    ''' Downloads the RSS feed for strZip and returns a centred paragraph made of every node value
    ''' that contains "current". Network or XML errors propagate to the caller, because the Try has
    ''' only a Finally.
    ''' </summary>
    Public Function DisplayWeather(ByVal strZip As String) As String
        Dim objXTR As XmlTextReader
        Dim objStringBlock As New StringBlock
        Dim strURL As String

        ' "]]" and then "[[" are removed, and the rest is percent-encoded so the value stays one
        ' query parameter. For example, "1234 AB&x" becomes "1234%20AB%26x".
        strURL = "http://xml.weather.yahoo.com/forecastrss?p=" & Uri.EscapeDataString(Replace(Replace(strZip, "]]", ""), "[[", ""))

        ' The host and the added u=f are chosen by whether the current request carries NL, not by
        ' strZip itself.
        If component.Request("NL") <> "" Then
            strURL = "http://weather.yahooapis.com/forecastrss?p=" & Uri.EscapeDataString(Replace(Replace(strZip, "]]", ""), "[[", "")) & "&u=f"
        End If

        ' The reader is built from the URL string, so the feed is fetched over the network as it
        ' is read.
        objXTR = New XmlTextReader(strURL)
        Try

        ' DTD declarations in the feed are skipped rather than processed.
        objXTR.WhitespaceHandling = WhitespaceHandling.Significant
        objXTR.DtdProcessing = DtdProcessing.Ignore

        ' Opened before the loop so all matched lines share one centred block.
        objStringBlock.Send("<p align=""center"">")

        'Retrieve RSS xml feed and parse through it
        Do While objXTR.Read()
            ' Read visits every node and tests its Value case-insensitively. Element nodes have an
            ' empty Value, so in practice text and CDATA content is matched. Each match is
            ' appended separately, and the value is emitted as-is, so any markup it contains is
            ' rendered by the browser.
            If InStr(objXTR.Value, "current", CompareMethod.Text) > 0 Then
                ' Two attribution phrases are removed from the matched text before output.
                objStringBlock.Send(Replace(Replace(objXTR.Value, "(provided by The Weather Channel)", ""), "Full Forecast at Yahoo! Weather", "") & "<br/>")
            End If
        Loop

        Finally
            ' The reader and its connection are released whether parsing finished or threw.
            objXTR.Close()
        End Try

        ' Reached only when reading succeeded. With no matching node the result is an empty
        ' centred paragraph.
        objStringBlock.Send("</p>")

        DisplayWeather = objStringBlock.HTMLsource
    End Function

End Class
