' SUSTITUTO de la librería _Apunte del back office, que no está disponible aquí.
' Solo tiene los miembros que usa INVOX.
Namespace Global._Apunte

    ''' <summary>
    ''' Área común que el back office pasa a cada clase: base de datos, contrato y log
    ''' </summary>
    Public Class cComunArea

        Public BaseDatos As _Comunes.cBaseDatos
        Public MiContratoId As Integer

        Public Sub New(ByVal aBaseDatos As _Comunes.cBaseDatos, ByVal aContratoId As Integer)
            BaseDatos = aBaseDatos
            MiContratoId = aContratoId
        End Sub

        ' Escribe una línea de log en la consola
        Public Sub Log(ByVal aTexto As String, ByVal aTipo As String, ByVal aOrigen As String, ByVal aDetalle As String)
            Console.WriteLine(String.Join(" ", {Date.Now.ToString("yyyy-MM-dd HH:mm:ss"), "[" & aTipo & "]", aOrigen, aDetalle, aTexto}.Where(Function(s) s <> "")))
        End Sub

    End Class

End Namespace
