Option Explicit On
Imports _Comunes
Imports _Apunte

Public Class InvoxContact
    Inherits Invox

    ' Datos de la petición
    Protected Contact_Phone As String
    Protected Contact_ServicioAutomarcacion As String
    Protected Contact_IdAgente As String
    Protected Contact_Id As String
    Protected Contact_Priority As String
    Protected Contact_FromDate As String
    Protected Contact_ToDate As String
    Protected Contact_ScheduleDate As String
    Protected Contact_ScheduleSameAgent As String

    'Datos de la respuesta al request
    Protected Contact_Response As String
    Protected Contact_Response_Status As Boolean
    Protected Contact_Response_Error As String

    ' Datos de la configuración
    Protected Config_claveLicenciaLlamada As String
    Protected Config_UrlContact As String

    'Contructor.
    Public Sub New(ByVal aCom As _Apunte.cComunArea, _
                   ByVal aIdConfiguracion As String, _
                   ByVal aContact_Phone As String, _
                   ByVal aContact_ServicioAutomarcacion As String, _
                   ByVal aContact_IdAgente As String, _
                   ByVal aContact_Id As String, _
                   ByVal aContact_Priority As Integer, _
                   ByVal aContact_FromDate As Date, _
                   ByVal aContact_ToDate As Date, _
                   ByVal aContact_ScheduleDate As Date, _
                   ByVal aTipo As String, _
                   ByVal aIdAsociado As String)

        MyBase.New(aCom, aIdConfiguracion, aTipo, aIdAsociado)

        Contact_Phone = aContact_Phone
        Contact_ServicioAutomarcacion = aContact_ServicioAutomarcacion
        Contact_IdAgente = aContact_IdAgente
        Contact_Id = aContact_Id
        Contact_Priority = IIf(aContact_Priority > 10, 10, IIf(aContact_Priority < 0, 0, aContact_Priority)).ToString

        If aContact_FromDate = Nothing Then
            Contact_FromDate = String.Empty
        Else
            Contact_FromDate = aContact_FromDate.ToString("yyyy-MM-dd HH:mm:ss") ' "2015-01-27 08:30:24"
        End If

        If aContact_ToDate = Nothing Then
            Contact_ToDate = String.Empty
        Else
            Contact_ToDate = aContact_ToDate.ToString("yyyy-MM-dd HH:mm:ss") '"2015-01-27 08:30:24"
        End If

        If aContact_ScheduleDate = Nothing Then
            Contact_ScheduleDate = String.Empty
        Else
            Contact_ScheduleDate = aContact_ScheduleDate.ToString("yyyy-MM-dd HH:mm:ss") '"2015-01-27 08:30:24"
        End If

        Contact_ScheduleSameAgent = CStr(IIf(cUtilCadena.IsNull(Contact_IdAgente), "0", "1"))

    End Sub

    ''' <summary>
    ''' funcion que se encarga de rellenar los datos de configuracion necesarios para Contact 
    ''' </summary>
    ''' <param name="Sel"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function CargarConfiguracion(ByVal Sel As _Comunes.cSelect_) As Boolean

        Config_UrlContact = Sel.Campo("urlContact").ToString
        Config_claveLicenciaLlamada = Sel.Campo("claveLicenciaLlamada").ToString

        Return True

    End Function

    'Genera el POST de la invocación del servicio
    Protected Overrides Function _PostData() As String
        Dim PostData As String = Nothing

        Try
            PostData =
                "type=post&function=addListDetail&" & _
                "ServiceID=" & Contact_ServicioAutomarcacion & _
                "&Phone=" & System.Net.WebUtility.UrlEncode(Contact_Phone) & _
                "&LicenseKey=" & Config_claveLicenciaLlamada & _
                IIf(cUtilCadena.IsNull(Contact_Id), String.Empty, "&ContactID=" & System.Net.WebUtility.UrlEncode(Contact_Id)) & _
                IIf(cUtilCadena.IsNull(Contact_FromDate), String.Empty, "&FromDate=" & Contact_FromDate) & _
                IIf(cUtilCadena.IsNull(Contact_ToDate), String.Empty, "&ToDate=" & Contact_ToDate) & _
                IIf(cUtilCadena.IsNull(Contact_IdAgente), String.Empty, "&AgentID=" & System.Net.WebUtility.UrlEncode(Contact_IdAgente)) & _
                IIf(cUtilCadena.IsNull(Contact_ScheduleDate), String.Empty, "&ScheduleDate=" & Contact_ScheduleDate) &
                IIf(cUtilCadena.IsNull(Contact_ScheduleSameAgent), String.Empty, "&ScheduleSameAgent=" & Contact_ScheduleSameAgent)

        Catch ex As Exception
            Invox_TrataError(Me, " PostData - Exception al generar el string con los parámetros:" & ex.Message)
            Return String.Empty
        End Try

        Return PostData

    End Function

    ''' <summary>
    ''' Invoca al servicio de Envío de Contactos
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Contact_Enviar() As Boolean

        Dim sError As String = String.Empty

        If Not CargarConfiguracion(sError) Then
            Return Invox_TrataError(Me, "Contact_Enviar - Error al cargar configuración " & sError)
        End If

        Dim oResponse As System.Net.WebResponse = Nothing

        Try

            'Clase base de red para enviar solicitud HTTP.
            Dim oRequest As System.Net.WebRequest

            'Crear la solicitud especificando la url
            oRequest = System.Net.WebRequest.Create(Config_UrlContact)

            'Establecer el Método solicitud a POST.

            oRequest.Method = "POST"

            Dim sPostData As String = _PostData()

            Dim byteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(sPostData)

            ' Log del envío de datos
            MiCom.Log("Datos para solicitud contacto: " & sPostData.Replace("&LicenseKey=" & Config_claveLicenciaLlamada, "&LicenseKey=****"), "TRAZA", "", "")

            oRequest.ContentType = "application/x-www-form-urlencoded"
            oRequest.ContentLength = byteArray.Length

            'Obteniendo acceso al flujo de datos de la solicitud
            ' Toma la corriente de la solicitud HTTP .
            Dim oDataStream As System.IO.Stream = oRequest.GetRequestStream()

            ' Escribe la corriente de datos
            oDataStream.Write(byteArray, 0, byteArray.Length)

            ' Cierra la secuencia de datos; no se requiere más.
            oDataStream.Close()

            ' Llama GetResponse y devuelve un WebResponse. Empleado para enviar una solicitud.
            oResponse = oRequest.GetResponse()

            'Obteniendo acceso al flujo de datos de la respuesta
            oDataStream = oResponse.GetResponseStream()

            'Opening the data stream using a StreamReader for easy access
            Dim oReader As New System.IO.StreamReader(oDataStream)

            'The readToEnd method returns the content of the response
            Dim sResponseFromServer As String = oReader.ReadToEnd()

            Contact_Response = sResponseFromServer

            '' Obtiene los datos de le respuesta
            _TrataRespuestaServicio(sResponseFromServer)

            MiCom.Log("Respuesta de Envío de SMS " & sResponseFromServer, "TRAZA", "", "")

            ' Guarda el resultado de la invocacion
            Save()

            'Cerrando el objeto stream
            oReader.Close()
            oDataStream.Close()
            oResponse.Close()

            Return True

        Catch ex As Exception

            ' Libera la respuesta y su conexión si falla la lectura
            If oResponse IsNot Nothing Then oResponse.Close()

            Return Invox_TrataError(Me, "SMS_Enviar - Excepcion " & ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Maneja la respuesta del servicio para pasar a atributos los valores
    ''' </summary>
    ''' <param name="jsonString"></param>
    ''' <remarks>
    ''' La respuesta es un objeto JSON con los campos status y error
    ''' </remarks>
    Protected Overrides Sub _TrataRespuestaServicio(ByVal jsonString As String)

        Try

            Dim json As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.Linq.JObject.Parse(jsonString)
            If json IsNot Nothing Then
                Contact_Response_Status = CType(json.SelectToken("status"), Boolean)
                Contact_Response_Error = CType(json.SelectToken("error"), String)
            End If


        Catch ex As Exception
            Invox_TrataError(Me, "Contact_TrataRespuestaServicio - Exception al tratar la respuesta de la invocación: " & ex.Message)
        End Try

    End Sub

    'Guarda la invocación en la BD
    Public Overrides Function Save() As Boolean

        Try

            Dim Consulta As String = "INSERT INTO PT_INVOX_CONTACT " & _
                               "(FECHA,CONTRATO,IDCONFIGURACION,TIPO,IDASOCIADO, " & _
                                "PHONE,CONTACTID,CONTACTPRIORITY,FROMDATE,TODATE,SCHEDULEDATE,SCHEDULESAMEAGENT," & _
                                "IDSERVICIOAUTOMARCACION,IDAGENTE, OK,RESULTADO,ERROR) VALUES (" & _
                                BaseDatos.Now.ToString("yyyyMMddHHmm") & "," & _
                                MiCom.MiContratoId.ToString & "," & _
                                ValorNumericoSQL(IdConfiguracion) & "," & _
                                If(cUtilCadena.IsNull(Tipo), "NULL", ValorNumericoSQL(Tipo)) & "," & _
                                If(cUtilCadena.IsNull(IdAsociado), "NULL", ValorNumericoSQL(IdAsociado)) & "," & _
                                IIf(cUtilCadena.IsNull(Contact_Phone), "NULL", _Comunes.cUtilCadena.SQL(Contact_Phone, True, 20)) & "," & _
                                IIf(cUtilCadena.IsNull(Contact_Id), "NULL", _Comunes.cUtilCadena.SQL(Contact_Id, True, 20)) & "," & _
                                IIf(cUtilCadena.IsNull(Contact_Priority), "NULL", Contact_Priority) & "," & _
                                IIf(cUtilCadena.IsNull(Contact_FromDate), "NULL", _Comunes.cUtilCadena.SQL(Contact_FromDate, True, 19)) & "," & _
                                IIf(cUtilCadena.IsNull(Contact_ToDate), "NULL", _Comunes.cUtilCadena.SQL(Contact_ToDate, True, 19)) & "," & _
                                IIf(cUtilCadena.IsNull(Contact_ScheduleDate), "NULL", _Comunes.cUtilCadena.SQL(Contact_ScheduleDate, True, 19)) & "," & _
                                IIf(cUtilCadena.IsNull(Contact_ScheduleSameAgent), "NULL", Contact_ScheduleSameAgent) & "," & _
                                If(cUtilCadena.IsNull(Contact_ServicioAutomarcacion), "NULL", ValorNumericoSQL(Contact_ServicioAutomarcacion)) & "," & _
                                IIf(cUtilCadena.IsNull(Contact_IdAgente), "NULL", _Comunes.cUtilCadena.SQL(Contact_IdAgente, True, 50)) & "," & _
                                IIf(Contact_Response_Status, "1", "0") & "," & _
                                IIf(cUtilCadena.IsNull(Contact_Response), "NULL", _Comunes.cUtilCadena.SQL(Contact_Response, True, 500)) & "," & _
                                IIf(cUtilCadena.IsNull(Contact_Response_Error), "NULL", _Comunes.cUtilCadena.SQL(Contact_Response_Error, True, 500)) & "); " & _
                                " SELECT @@IDENTITY;"

            With New cSelect_(BaseDatos, Consulta)
                pId = .Campo(0).ToString
                Return True
            End With

        Catch ex As Exception
            Me.TrataError(ex, "Save", "", False)
            Return False
        End Try

    End Function

    'Devuelve el literal numérico SQL del valor indicado
    Private Shared Function ValorNumericoSQL(ByVal valor As String) As String
        Return Decimal.Parse(valor.Trim, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Notifica un error producido en la libreria durante la preparación de la petición
    ''' Sobrescribimos para anotar la descripción del error en la var miembro que la contendrá
    ''' </summary>
    ''' <param name="Obj"></param>
    ''' <param name="Mensaje"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function Invox_TrataError(ByVal Obj As Object, ByVal Mensaje As String) As Boolean

        Contact_Response_Error = Mensaje

        Return MyBase.Invox_TrataError(Me, Mensaje)

    End Function

End Class
