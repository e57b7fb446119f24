''' <summary>
''' Shows a daily horoscope RSS feed when this module's setup enables it, and otherwise shows an
''' error message.
''' </summary>
Public Class clsHoroscopes

	Dim control As New clsDBOpen
	Dim component As New clsFunctions

	Private Const GetModuleID As Long = 57

	Public Function USR_Horoscopes_Main() As String
		Dim StringBlock As New StringBlock

		' Any setting other than Enable shows error 200.
		If component.Setup(GetModuleID, "HoroscopesEnable") = "Enable" Then
			StringBlock.Send(component.RSS_Feed_Read("http://feeds.astrology.com/dailyextended"))
		Else
			StringBlock.Send(component.Error_Show(200))
		End If

		Return StringBlock.HTMLsource
	End Function

End Class
