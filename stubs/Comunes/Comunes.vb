' SUSTITUTO de la librería _Comunes del back office, que no está disponible aquí.
' Solo tiene los miembros que usa INVOX, sobre MariaDB mediante el paquete MySqlConnector.

''' <summary>
''' Base de datos: cadena de conexión y reloj del servidor
''' </summary>
Public Class cBaseDatos

    Public ReadOnly CadenaConexion As String

    Public Sub New(ByVal aCadenaConexion As String)
        CadenaConexion = aCadenaConexion
    End Sub

    ' Fecha y hora de la propia base de datos
    Public ReadOnly Property Now As Date
        Get
            Return CDate(New cSelect_(Me, "SELECT NOW()").Campo(0))
        End Get
    End Property

End Class

''' <summary>
''' Ejecuta una consulta y conserva el primer registro del primer resultado que devuelve columnas
''' </summary>
Public Class cSelect_

    Private ReadOnly Registro As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly Valores As New List(Of Object)

    ''' <param name="aParametros">Valores de los parámetros @p0, @p1... de la consulta</param>
    Public Sub New(ByVal aBaseDatos As cBaseDatos, ByVal aConsulta As String, ByVal ParamArray aParametros As Object())

        Using Conexion As New MySqlConnection(aBaseDatos.CadenaConexion)
            Conexion.Open()
            Using Comando As New MySqlCommand(aConsulta, Conexion)
                For i As Integer = 0 To aParametros.Length - 1
                    Comando.Parameters.AddWithValue("@p" & i, aParametros(i))
                Next
                Using Lector As MySqlDataReader = Comando.ExecuteReader()
                    Do While Lector.FieldCount = 0 AndAlso Lector.NextResult()
                    Loop
                    If Lector.FieldCount > 0 AndAlso Lector.Read() Then
                        For i As Integer = 0 To Lector.FieldCount - 1
                            Registro(Lector.GetName(i)) = Lector.GetValue(i)
                            Valores.Add(Lector.GetValue(i))
                        Next
                    End If
                End Using
            End Using
        End Using

    End Sub

    ' Indica si la consulta ha devuelto algún registro
    Public ReadOnly Property HayRegistro As Boolean
        Get
            Return Valores.Count > 0
        End Get
    End Property

    ' Valor del campo indicado por nombre o por posición
    Public Function Campo(ByVal aCampo As Object) As Object
        If Not HayRegistro Then Throw New InvalidOperationException("La consulta no ha devuelto ningún registro")
        If TypeOf aCampo Is String Then
            If Not Registro.ContainsKey(aCampo) Then Throw New ArgumentException("No existe el campo " & aCampo)
            Return Registro(aCampo)
        End If
        Return Valores(CInt(aCampo))
    End Function

    ' Valor numérico del campo, o el valor por defecto si es nulo
    Public Function CampoNum(ByVal aCampo As String, ByVal aPorDefecto As Decimal) As Decimal
        Dim Valor As Object = Campo(aCampo)
        Return If(IsDBNull(Valor), aPorDefecto, CDec(Valor))
    End Function

    ' Valor lógico del campo si existe; si no existe, el valor por defecto, y si es nulo, aSiNulo
    Public Function CampoBoolSiExiste(ByVal aCampo As String, ByVal aPorDefecto As Boolean, ByVal aSiNulo As Boolean) As Boolean
        If Not Registro.ContainsKey(aCampo) Then Return aPorDefecto
        Dim Valor As Object = Registro(aCampo)
        Return If(IsDBNull(Valor), aSiNulo, CBool(Valor))
    End Function

End Class

''' <summary>
''' Utilidades de cadenas
''' </summary>
Public Class cUtilCadena

    ' Indica si la cadena es Nothing o vacía
    Public Shared Function IsNull(ByVal aTexto As String) As Boolean
        Return String.IsNullOrEmpty(aTexto)
    End Function

    ' Literal SQL del texto, cortado a aLongitud caracteres, que MariaDB lee como el mismo texto
    Public Shared Function SQL(ByVal aTexto As String, ByVal aComillas As Boolean, ByVal aLongitud As Integer) As String
        Dim Texto As String = If(aTexto, String.Empty)
        If Texto.Length > aLongitud Then Texto = Texto.Substring(0, aLongitud)
        Texto = Texto.Replace("\", "\\").Replace("'", "''")
        Return If(aComillas, "'" & Texto & "'", Texto)
    End Function

End Class
