' Ejemplo: hace la parte del back office, que envía un SMS y un contacto con los datos recibidos
' Uso: dotnet run --project example -- idConfiguracion telefono remitente mensaje servicio
Module Ejemplo

    Sub Main(ByVal args As String())
        If args.Length < 5 Then
            Console.WriteLine("Uso: example idConfiguracion telefono remitente mensaje servicio")
            Environment.Exit(2)
        End If

        Dim BaseDatos As New _Comunes.cBaseDatos(If(Environment.GetEnvironmentVariable("INVOX_BD"), "Server=localhost;Database=invox;User ID=invox;Password=invox"))
        Dim Com As New _Apunte.cComunArea(BaseDatos, 1)

        Dim Sms As New InvoxSMS(Com, args(0), args(1), args(2), args(3), Date.Now, "", "")
        Console.WriteLine("SMS_Enviar: " & Sms.SMS_Enviar())

        Dim Contacto As New InvoxContact(Com, args(0), args(1), args(4), "", "", 5, Nothing, Nothing, Nothing, "", "")
        Console.WriteLine("Contact_Enviar: " & Contacto.Contact_Enviar())
    End Sub

End Module
