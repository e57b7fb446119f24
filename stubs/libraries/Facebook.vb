' Stand-in for the Facebook sign-in SDK: it reads the registration data from the request's
' "signed_request" field (signature.payload, payload base64url JSON) and checks no signature.

Namespace Facebook

    Public Class FacebookSignedRequest
        Public Data As Object
    End Class

    Namespace Web
        Public Class FacebookWebContext
            Public SignedRequest As FacebookSignedRequest

            Public Shared ReadOnly Property Current As FacebookWebContext
                Get
                    Dim ctx As New FacebookWebContext
                    Dim raw As String = HttpContext.Current.Request("signed_request")
                    If Not String.IsNullOrEmpty(raw) Then
                        ' The part before the first "." is dropped, unlike the Facebook SDK, which
                        ' checks it against the app secret before it accepts the data.
                        Dim payload As String = raw.Substring(raw.IndexOf("."c) + 1).Replace("-"c, "+"c).Replace("_"c, "/"c)
                        payload = payload.PadRight(payload.Length + (4 - payload.Length Mod 4) Mod 4, "="c)
                        Dim json As String = Encoding.UTF8.GetString(Convert.FromBase64String(payload))
                        ctx.SignedRequest = New FacebookSignedRequest With {.Data = ToExpando(New JavaScriptSerializer().DeserializeObject(json))}
                    End If
                    Return ctx
                End Get
            End Property

            Private Shared Function ToExpando(ByVal value As Object) As Object
                Dim dict = TryCast(value, IDictionary(Of String, Object))
                If dict Is Nothing Then Return value
                Dim result As IDictionary(Of String, Object) = New ExpandoObject()
                For Each pair In dict
                    result(pair.Key) = ToExpando(pair.Value)
                Next
                Return result
            End Function
        End Class
    End Namespace

End Namespace
