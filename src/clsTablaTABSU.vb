''' <summary>
''' Wraps the TABSU table (the branches) as clsTablaTABCODAL does TABCODAL. Datos holds the loaded
''' rows and KOSU the branch code of the row that Buscar found.
''' </summary>
Public Class clsTablaTABSU
    Private lcl_ConnectionString As String = ""
    Private lcl_Tabla As String = "TABSU"
    Private lcl_KOSU As String = ""
    Public Datos As New DataTable
    Public oCon As New SqlClient.SqlConnection

    Public Property ConnectionString() As String
        Get
            Return lcl_ConnectionString
        End Get
        Set(ByVal vNewValue As String)
            lcl_ConnectionString = vNewValue
            oCon.ConnectionString = vNewValue
        End Set
    End Property

    Public ReadOnly Property KOSU() As String
        Get
            Return lcl_KOSU
        End Get
    End Property

    Public Sub RecargaDatosTabla()
        Dim Adaptador As New SqlClient.SqlDataAdapter("SELECT * FROM " & lcl_Tabla, oCon)
        Datos.Clear()
        ' Fill opens and closes the connection itself when it is closed.
        Adaptador.Fill(Datos)
        Adaptador.Dispose()
        oCon.Close()
    End Sub

    ''' <summary>
    ''' Loads KOSU from the first row whose sCampo equals sValorClave and returns the number of
    ''' matches. With no match KOSU is "", so no earlier branch code is kept.
    ''' </summary>
    Public Function Buscar(ByVal sValorClave As String, ByVal sCampo As String) As Integer
        Dim aDatosBusqueda() As DataRow
        aDatosBusqueda = Datos.Select("[" & sCampo & "] = '" & Replace(sValorClave, "'", "''") & "'")
        lcl_KOSU = ""
        If aDatosBusqueda.Count > 0 AndAlso Not IsDBNull(aDatosBusqueda(0)("KOSU")) Then
            lcl_KOSU = aDatosBusqueda(0)("KOSU")
        End If
        Return aDatosBusqueda.Count
    End Function
End Class
