Option Explicit On
Imports System.Xml
Imports _Comunes
Imports _Apunte

Public Class InvoxSMS
    Inherits Invox

    ' Datos de la petición
    Protected sms_Phone As String
    Protected sms_From As String
    Protected sms_Message As String
    Protected sms_SendDate As String '"2015-01-27T08:30"

    ' Datos de la configuración
    Protected Config_urlSMS As String
    Protected Config_userNumimtecSMS As String
    Protected Config_PasswordNumimtecSMS As String
    Protected Config_UnicodeSMS As Boolean = False
    Protected Config_MaxLengthSMS As Integer = 160

    'Datos de la respuesta
    Private sms_Response As String
    Private sms_Response_Reason As String
    Private sms_Response_Status As Boolean
    Private sms_Response_Id As String
    Private sms_Response_Saldo As String

    'Constructor Contructor al que se le pasa la clase
    Public Sub New(ByVal aCom As _Apunte.cComunArea, _
                   ByVal aIdConfiguracion As String, _
                   ByVal aSmsPhone As String, _
                   ByVal aSmsFrom As String, _
                   ByVal aSmsMessage As String, _
                   ByVal aSmsSendDate As Date, _
                   ByVal aTipo As String, _
                   ByVal aIdAsociado As String)

        MyBase.New(aCom, aIdConfiguracion, aTipo, aIdAsociado)

        sms_Phone = aSmsPhone.Trim
        sms_From = aSmsFrom.Trim
        sms_Message = aSmsMessage.Trim
        sms_SendDate = aSmsSendDate.ToString("yyyy-MM-ddTHH:mm")
    End Sub

    ''' <summary>
    ''' Invoca al servicio de envío de SMS
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SMS_Enviar() As Boolean

        Dim sError As String = String.Empty

        If Not CargarConfiguracion(sError) Then
            Return Invox_TrataError(Me, "SMS_Enviar - Error al cargar configuración " & sError)
        End If

        Dim oResponse As System.Net.WebResponse = Nothing

        Try

            'Clase base de red para enviar solicitud HTTP.
            Dim oRequest As System.Net.WebRequest

            'Crear la solicitud especificando la url
            oRequest = System.Net.WebRequest.Create(Config_urlSMS)

            'Establecer el Método solicitud a POST.

            oRequest.Method = "POST"

            Dim sPostData As String = _PostData()

            Dim byteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(sPostData)

            ' Log del envío de datos
            MiCom.Log("Datos para envío de SMS: " & sPostData.Replace("&password=" & System.Net.WebUtility.UrlEncode(Config_PasswordNumimtecSMS), "&password=****"), "TRAZA", "", "")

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

            sms_Response = sResponseFromServer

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
    ''' Genera el post de la invocación del servicio
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function _PostData() As String
        Dim PostData As String = Nothing

        'NOTA: Los valores se codifican para el formulario (application/x-www-form-urlencoded), para que
        ' un +, un & o un % del mensaje o del teléfono lleguen tal cual al servidor


        Try
            PostData = "formato=XML&telefono=" & System.Net.WebUtility.UrlEncode(sms_Phone) & "&mensaje=" & System.Net.WebUtility.UrlEncode(sms_Message) & "&remitente=" & System.Net.WebUtility.UrlEncode(sms_From) & _
                "&usuario=" & System.Net.WebUtility.UrlEncode(Config_userNumimtecSMS) & "&password=" & System.Net.WebUtility.UrlEncode(Config_PasswordNumimtecSMS)

            If sms_SendDate <> "" Then PostData += "&fecha_envio=" & sms_SendDate

            If Config_UnicodeSMS Then
                PostData += "&unicode=1"
            End If

        Catch ex As Exception
            Invox_TrataError(Me, "SMS_PostData - Excepcion " & ex.Message)
            Return String.Empty
        End Try

        Return PostData

    End Function


    '   Ejemplo de respuesta:
    '   HTTP/1.1 200 OK
    '   Cache-Control: private
    '   Content-Type: application/xml; charset=utf-8
    '   Vary: Accept-Encoding
    '   Server: 
    '   X-AspNet-Version: 2.0.50727
    '   X-Powered-By: ASP.NET
    '   Date: Wed, 02 Apr 2008 10:15:15 GMT
    '   Content-Length: 214

    '   <?xml version="1.0" encoding="utf-8" ?> 
    '   <data saldo="66292.0700" status="success" reason="999999990">
    '   
    '   </data>


    ''' <summary>
    ''' Maneja la respuesta del servicio para pasar a atributos los valores
    ''' </summary>
    ''' <param name="xmlString"></param>
    ''' <remarks>
    ''' Envia una respuesta xml que es algo asi:
    ''' <?xml version="1.0" encoding="utf-8"?>
    ''' <data saldo="1000" status="success" reason="999999999" />
    ''' </remarks>
    Protected Overrides Sub _TrataRespuestaServicio(ByVal xmlString As String)
        Try

            ' create an XmlReader instance from the xml string result
            Using xml As XmlReader = XmlReader.Create(New IO.StringReader(xmlString))

                ' get attributes from the xml. Just go until you need the value elemnt. The value should be a response. Returns true if value exists.
                xml.ReadToFollowing("data")

                ' Output the status - this needs to be amended if issues occur using .ToLower
                sms_Response_Status = (xml.GetAttribute("status").ToLower.Trim = "success")

                sms_Response_Reason = xml.GetAttribute("reason")

                sms_Response_Id = xml.GetAttribute("id")

                sms_Response_Saldo = xml.GetAttribute("saldo")


            End Using

        Catch ex As Exception
            MiCom.Log("SMS_TrataRespuestaServicio - Error al tratar la respuesta de envío de SMS " & ex.Message, "ERROR", "", "")
        End Try
    End Sub

    '''<summary>
    ''' funcion que se encarga de rellenar los datos de configuracion necesarios para enviar los sms 
    ''' </summary>
    ''' <param name="Sel"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function CargarConfiguracion(ByVal Sel As _Comunes.cSelect_) As Boolean

        Try

            Config_urlSMS = Sel.Campo("urlSMS").ToString
            Config_userNumimtecSMS = Sel.Campo("userNumimtecSMS").ToString
            Config_PasswordNumimtecSMS = Sel.Campo("PasswordNumimtecSMS").ToString
            Config_UnicodeSMS = CBool(Sel.CampoBoolSiExiste("UnicodeSMS", False, False).ToString)
            Config_MaxLengthSMS = CInt(Sel.CampoNum("MaxLengthSMS", 160).ToString())

            Config_MaxLengthSMS = IIf(Config_MaxLengthSMS <= 0, 160, Config_MaxLengthSMS)

            Return True

        Catch ex As Exception

            Return False
        End Try

    End Function

    'Guarda la invocación en la BD
    Public Overrides Function Save() As Boolean

        Try

            Dim Consulta As String = "INSERT INTO PT_INVOX_SMS " & _
                    "(FECHA,CONTRATO,IDCONFIGURACION,TIPO,IDASOCIADO,SMSPHONE,SMSFROM,SMSMESSAGE,SMSSENDDATE,OK,RESULTADO,ERROR) VALUES (" & _
                    BaseDatos.Now.ToString("yyyyMMddHHmm") & "," & _
                    MiCom.MiContratoId.ToString & "," & _
                    ValorNumericoSQL(IdConfiguracion) & "," & _
                    If(cUtilCadena.IsNull(Tipo), "NULL", ValorNumericoSQL(Tipo)) & "," & _
                    If(cUtilCadena.IsNull(IdAsociado), "NULL", ValorNumericoSQL(IdAsociado)) & "," & _
                    _Comunes.cUtilCadena.SQL(sms_Phone, True, 20) & "," & _
                    _Comunes.cUtilCadena.SQL(sms_From, True, 100) & "," & _
                    _Comunes.cUtilCadena.SQL(sms_Message, True, Config_MaxLengthSMS) & "," & _
                    _Comunes.cUtilCadena.SQL(sms_SendDate, True, 16) & "," & _
                    IIf(sms_Response_Status, "1", "0") & "," & _
                    IIf(cUtilCadena.IsNull(sms_Response), "NULL", _Comunes.cUtilCadena.SQL(sms_Response, True, 500)) & "," & _
                    IIf(cUtilCadena.IsNull(sms_Response_Reason), "NULL", _Comunes.cUtilCadena.SQL(sms_Response_Reason, True, 500)) & "); " & _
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

        sms_Response_Reason = Mensaje

        Return MyBase.Invox_TrataError(Me, Mensaje)

    End Function

End Class
