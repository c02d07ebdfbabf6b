''' <summary>
''' Clase base de las invocaciones a los servicios de Invox (SMS y contactos de automarcación):
''' carga la configuración de la BD, trata los errores y los anota en el log del área común
''' </summary>
Public MustInherit Class Invox

    Protected MiCom As _Apunte.cComunArea
    Protected BaseDatos As _Comunes.cBaseDatos
    Protected IdConfiguracion As String
    Protected Tipo As String
    Protected IdAsociado As String

    ' Identificador del registro guardado por Save
    Protected pId As String

    Public Sub New(ByVal aCom As _Apunte.cComunArea, _
                   ByVal aIdConfiguracion As String, _
                   ByVal aTipo As String, _
                   ByVal aIdAsociado As String)

        MiCom = aCom
        BaseDatos = aCom.BaseDatos
        IdConfiguracion = aIdConfiguracion
        Tipo = aTipo
        IdAsociado = aIdAsociado
    End Sub

    ' Rellena los datos de configuración a partir del registro de PT_INVOX_CONFIGURACION
    Public MustOverride Function CargarConfiguracion(ByVal Sel As _Comunes.cSelect_) As Boolean

    ' Genera el POST de la invocación del servicio
    Protected MustOverride Function _PostData() As String

    ' Pasa a atributos los valores de la respuesta del servicio
    Protected MustOverride Sub _TrataRespuestaServicio(ByVal sRespuesta As String)

    ' Guarda la invocación en la BD
    Public MustOverride Function Save() As Boolean

    ''' <summary>
    ''' Lee la configuración IdConfiguracion de PT_INVOX_CONFIGURACION y la pasa a la clase derivada
    ''' </summary>
    ''' <param name="sError">Motivo por el que no se ha podido cargar</param>
    Public Function CargarConfiguracion(ByRef sError As String) As Boolean

        Try

            Dim Sel As New _Comunes.cSelect_(BaseDatos, "SELECT * FROM PT_INVOX_CONFIGURACION WHERE IDCONFIGURACION = @p0", IdConfiguracion)

            If Not Sel.HayRegistro Then
                sError = "No existe la configuración " & IdConfiguracion
                Return False
            End If

            Return CargarConfiguracion(Sel)

        Catch ex As Exception
            sError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Notifica un error producido en la librería: lo anota en el log y devuelve False
    ''' </summary>
    Protected Overridable Function Invox_TrataError(ByVal Obj As Object, ByVal Mensaje As String) As Boolean

        MiCom.Log(Mensaje, "ERROR", Obj.GetType.Name, "")

        Return False

    End Function

    ''' <summary>
    ''' Anota en el log una excepción producida en la función indicada
    ''' </summary>
    Protected Sub TrataError(ByVal ex As Exception, ByVal sFuncion As String, ByVal sDatos As String, ByVal bRelanzar As Boolean)

        MiCom.Log(Me.GetType.Name & "." & sFuncion & " - Excepción " & ex.Message & " " & sDatos, "ERROR", Me.GetType.Name, sFuncion)

        If bRelanzar Then Throw ex

    End Sub

End Class
