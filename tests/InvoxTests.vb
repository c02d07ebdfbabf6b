' Pruebas de los envíos de INVOX tal como los hace el back office, contra MariaDB (INVOX_BD)
' y el sustituto de los servicios de Invox (stubs/Servidor) en un puerto libre de localhost
Public Class InvoxTests

    ''' <summary>
    ''' The INVOX_BD environment variable overrides the connection string; without it the tests use
    ''' the local default. Shared fields initialise in order, so BaseDatos and Com exist before the
    ''' stub service starts.
    ''' </summary>
    Private Shared ReadOnly BaseDatos As New cBaseDatos(If(Environment.GetEnvironmentVariable("INVOX_BD"), "Server=localhost;Database=invox;User ID=invox;Password=invox"))
    Private Shared ReadOnly Com As New _Apunte.cComunArea(BaseDatos, 7)
    ''' <summary>
    ''' Starts the stub service once for the whole class, so every test shares one listener and the
    ''' stub's id counter and balance.
    ''' </summary>
    Private Shared ReadOnly UrlServicio As String = IniciarServicio()

    ''' <summary>
    ''' Binding to port 0 lets the system pick an unused port; the listener is stopped at once, so
    ''' the port is free again for HttpListener or, as in Servicio_Inaccesible, for nobody.
    ''' </summary>
    Private Shared Function PuertoLibre() As Integer
        Dim Oyente As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Oyente.Start()
        PuertoLibre = CType(Oyente.LocalEndpoint, Net.IPEndPoint).Port
        Oyente.Stop()
    End Function

    Private Shared Function IniciarServicio() As String
        Dim Url As String = "http://localhost:" & PuertoLibre() & "/"
        Servidor.Servidor.Iniciar(Url)
        Return Url
    End Function

    ' Crea la configuración aId apuntando a aUrl y borra sus envíos anteriores
    Private Shared Sub Configurar(ByVal aId As Integer, ByVal aUrl As String, Optional ByVal aMaxLength As Integer = 160)
        ' Runs several statements in one command; cSelect_ skips results without columns, so
        ' nothing is read and the object is discarded. @p0 is reused in all four statements, which
        ' clears earlier sends before inserting the configuration.
        Dim Unused = New cSelect_(BaseDatos, "DELETE FROM PT_INVOX_CONFIGURACION WHERE IDCONFIGURACION = @p0; " &
            "DELETE FROM PT_INVOX_SMS WHERE IDCONFIGURACION = @p0; DELETE FROM PT_INVOX_CONTACT WHERE IDCONFIGURACION = @p0; " &
            "INSERT INTO PT_INVOX_CONFIGURACION (IDCONFIGURACION, urlSMS, userNumimtecSMS, PasswordNumimtecSMS, UnicodeSMS, MaxLengthSMS, urlContact, claveLicenciaLlamada) " &
            "VALUES (@p0, @p1, 'usuario', 'clave', 0, @p2, @p3, '')", aId, aUrl & "sms", aMaxLength, aUrl & "contact")
    End Sub

    Private Shared Function UltimoRegistro(ByVal aTabla As String, ByVal aId As Integer) As cSelect_
        ' Newest row first by ID, and cSelect_ keeps only the first row, so this returns the last
        ' send of that configuration.
        Return New cSelect_(BaseDatos, "SELECT * FROM " & aTabla & " WHERE IDCONFIGURACION = @p0 ORDER BY ID DESC LIMIT 1", aId)
    End Function

    Private Shared Function SMS(ByVal aId As Integer, ByVal aMensaje As String) As InvoxSMS
        ' The phone has surrounding spaces; the tests expect it stored and sent without them.
        Return New InvoxSMS(Com, aId.ToString, " +34600111222 ", "CLINICA", aMensaje, New Date(2026, 12, 20, 9, 30, 0), "2", "15")
    End Function

    Private Shared Function Contacto(ByVal aId As Integer, ByVal aServicio As String, ByVal aAgente As String, ByVal aPrioridad As Integer) As InvoxContact
        Return New InvoxContact(Com, aId.ToString, "+34600333444", aServicio, aAgente, "C-1", aPrioridad, New Date(2026, 12, 20, 9, 0, 0), New Date(2026, 12, 20, 14, 0, 0), Nothing, "", "")
    End Function

    <Fact>
    Public Sub SMS_SinConfiguracion_DevuelveFalseYNoGuarda()
        ' Configuring first clears old sends, then the configuration is deleted so the send finds
        ' no configuration.
        Configurar(901, UrlServicio)
        Dim Unused = New cSelect_(BaseDatos, "DELETE FROM PT_INVOX_CONFIGURACION WHERE IDCONFIGURACION = 901")

        Assert.False(SMS(901, "Hola").SMS_Enviar())
        Assert.False(UltimoRegistro("PT_INVOX_SMS", 901).HayRegistro)
    End Sub

    <Fact>
    Public Sub SMS_Enviar_GuardaElEnvio()
        Configurar(902, UrlServicio)

        ' Quote, backslash, ampersand, plus and percent must survive form encoding and SQL quoting
        ' unchanged.
        Assert.True(SMS(902, "Cita en l'Hospitalet \ sala 3 & 4 + 100%").SMS_Enviar())

        Dim Fila = UltimoRegistro("PT_INVOX_SMS", 902)
        Assert.Equal("+34600111222", Fila.Campo("SMSPHONE").ToString)
        Assert.Equal("Cita en l'Hospitalet \ sala 3 & 4 + 100%", Fila.Campo("SMSMESSAGE").ToString)
        ' The stub's reason counts the 40 characters of the message and repeats the trimmed phone.
        Assert.Equal("Mensaje de 40 caracteres para +34600111222", Fila.Campo("ERROR").ToString)
        Assert.Equal("2026-12-20T09:30", Fila.Campo("SMSSENDDATE").ToString)
        Assert.Equal(7, CInt(Fila.Campo("CONTRATO")))
        Assert.True(CBool(Fila.Campo("OK")))
    End Sub

    <Fact>
    Public Sub Contact_Enviar_GuardaElContacto()
        Configurar(903, UrlServicio)

        Assert.True(Contacto(903, "12", "agente1", 15).Contact_Enviar())

        Dim Fila = UltimoRegistro("PT_INVOX_CONTACT", 903)
        Assert.Equal("+34600333444", Fila.Campo("PHONE").ToString)
        ' Priority 15 is expected to be stored as 10.
        Assert.Equal(10, CInt(Fila.Campo("CONTACTPRIORITY")))
        ' A non-empty agent is expected to set SCHEDULESAMEAGENT.
        Assert.True(CBool(Fila.Campo("SCHEDULESAMEAGENT")))
        Assert.Equal(12, CInt(Fila.Campo("IDSERVICIOAUTOMARCACION")))
        Assert.True(IsDBNull(Fila.Campo("SCHEDULEDATE")))
        Assert.True(CBool(Fila.Campo("OK")))
    End Sub

    <Fact>
    Public Sub Servicio_RespondeError_GuardaOKCeroYElMotivo()
        Configurar(904, UrlServicio)

        ' The stub treats only empty or absent fields as missing, so this expects the blank
        ' message to arrive empty, while the send itself still returns True.
        Assert.True(SMS(904, "   ").SMS_Enviar())
        Dim FilaSMS = UltimoRegistro("PT_INVOX_SMS", 904)
        Assert.False(CBool(FilaSMS.Campo("OK")))
        Assert.Equal("Falta mensaje", FilaSMS.Campo("ERROR").ToString)

        Assert.True(Contacto(904, "", "", -3).Contact_Enviar())
        Dim FilaContacto = UltimoRegistro("PT_INVOX_CONTACT", 904)
        Assert.False(CBool(FilaContacto.Campo("OK")))
        Assert.Equal("Falta ServiceID", FilaContacto.Campo("ERROR").ToString)
        ' Priority -3 is expected to be stored as 0, and the empty agent as False.
        Assert.Equal(0, CInt(FilaContacto.Campo("CONTACTPRIORITY")))
        Assert.False(CBool(FilaContacto.Campo("SCHEDULESAMEAGENT")))
    End Sub

    <Fact>
    Public Sub Servicio_Inaccesible_DevuelveFalse()
        ' A fresh free port has no listener, so both requests fail to connect and nothing is
        ' saved.
        Configurar(905, "http://localhost:" & PuertoLibre() & "/")

        Assert.False(SMS(905, "Hola").SMS_Enviar())
        Assert.False(Contacto(905, "12", "", 5).Contact_Enviar())
        Assert.False(UltimoRegistro("PT_INVOX_SMS", 905).HayRegistro)
    End Sub

    <Fact>
    Public Sub SMS_MensajeLargo_SeGuardaCortadoAMaxLength()
        Configurar(906, UrlServicio, 10)

        Assert.True(SMS(906, "Recordatorio de su cita de mañana").SMS_Enviar())
        ' With MaxLengthSMS 10 only the first ten characters are stored.
        Assert.Equal("Recordator", UltimoRegistro("PT_INVOX_SMS", 906).Campo("SMSMESSAGE").ToString)
    End Sub

End Class
