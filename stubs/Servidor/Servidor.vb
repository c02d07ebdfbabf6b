' SUSTITUTO de los servicios de Invox, que no están disponibles aquí: un programa HttpListener que
' responde a los POST de la pasarela de SMS (.../sms, XML) y del automarcador (.../contact, JSON)
' a partir de los datos recibidos. No comprueba credenciales (usuario, password, LicenseKey).
' Uso: dotnet run --project stubs/Servidor -- http://localhost:8089/
Public Module Servidor

    Private UltimoId As Integer = 0
    Private Saldo As Integer = 1000

    Sub Main(ByVal args As String())
        Dim Prefijo As String = If(args.Length > 0, args(0), "http://localhost:8089/")
        Iniciar(Prefijo)
        Console.WriteLine("Servicios de Invox (sustituto) en " & Prefijo & "sms y " & Prefijo & "contact")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    ' Empieza a atender las peticiones en el prefijo indicado (termina en /)
    Public Function Iniciar(ByVal aPrefijo As String) As HttpListener
        Dim Oyente As New HttpListener()
        Oyente.Prefixes.Add(aPrefijo)
        Oyente.Start()
        Task.Run(Sub()
                     Do While Oyente.IsListening
                         Atender(Oyente.GetContext())
                     Loop
                 End Sub)
        Return Oyente
    End Function

    Private Sub Atender(ByVal Contexto As HttpListenerContext)
        Dim Datos As Specialized.NameValueCollection
        Using Lector As New IO.StreamReader(Contexto.Request.InputStream, Text.Encoding.UTF8)
            Datos = HttpUtility.ParseQueryString(Lector.ReadToEnd())
        End Using

        Dim Respuesta As String
        Dim Ruta As String = Contexto.Request.Url.AbsolutePath.TrimEnd("/"c)
        If Contexto.Request.HttpMethod = "POST" AndAlso Ruta.EndsWith("/sms") Then
            Respuesta = RespuestaSMS(Datos)
            Contexto.Response.ContentType = "application/xml; charset=utf-8"
        ElseIf Contexto.Request.HttpMethod = "POST" AndAlso Ruta.EndsWith("/contact") Then
            Respuesta = RespuestaContacto(Datos)
            Contexto.Response.ContentType = "application/json; charset=utf-8"
        Else
            Respuesta = "No existe " & Ruta
            Contexto.Response.StatusCode = 404
        End If

        Dim Bytes As Byte() = Text.Encoding.UTF8.GetBytes(Respuesta)
        Contexto.Response.OutputStream.Write(Bytes, 0, Bytes.Length)
        Contexto.Response.Close()
    End Sub

    ' Pasarela de SMS: atributos en el orden documentado en InvoxSMS, con el saldo primero
    Private Function RespuestaSMS(ByVal Datos As Specialized.NameValueCollection) As String
        Dim Faltan As String = FaltanCampos(Datos, "telefono", "mensaje")
        Dim Id As String = String.Empty
        If Faltan = "" Then
            Id = Threading.Interlocked.Increment(UltimoId).ToString
            Threading.Interlocked.Add(Saldo, -CInt(Math.Ceiling(Datos("mensaje").Length / 160)))
        End If
        Dim Xml = <data saldo=<%= Saldo %> status=<%= If(Faltan = "", "success", "error") %>
                      reason=<%= If(Faltan = "", "Mensaje de " & Datos("mensaje").Length & " caracteres para " & Datos("telefono"), "Falta " & Faltan) %>
                      id=<%= Id %>/>
        Return "<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf & Xml.ToString()
    End Function

    ' Automarcador: solo atiende function=addListDetail, con un teléfono de cifras y un + delante si acaso
    Private Function RespuestaContacto(ByVal Datos As Specialized.NameValueCollection) As String
        Dim Faltan As String = FaltanCampos(Datos, "ServiceID", "Phone")
        Dim sError As String = If(Datos("function") <> "addListDetail", "Función desconocida " & Datos("function"), If(Faltan = "", "", "Falta " & Faltan))
        If sError = "" AndAlso Not Text.RegularExpressions.Regex.IsMatch(Datos("Phone"), "^\+?[0-9]+$") Then sError = "Teléfono no válido " & Datos("Phone")
        Return Text.Json.JsonSerializer.Serialize(New With {Key .status = (sError = ""), Key .error = sError})
    End Function

    ' Nombres de los campos vacíos o ausentes, separados por comas
    Private Function FaltanCampos(ByVal Datos As Specialized.NameValueCollection, ByVal ParamArray Campos As String()) As String
        Return String.Join(", ", Campos.Where(Function(c) String.IsNullOrEmpty(Datos(c))))
    End Function

End Module
