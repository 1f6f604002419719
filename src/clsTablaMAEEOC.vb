' Wraps the MAEEOC table as a single-record cursor. RecargaDatosTabla or EjecutaQry fills the
' public DataTable Datos, and CargaDatos copies one row, chosen by Indice, the Move methods or
' Buscar, into private fields that the properties expose. Agregar, Guardar and Eliminar turn those
' fields into INSERT, UPDATE and DELETE statements on the shared connection oCon. When a statement
' succeeds, they make the same change to Datos, so the rows in memory follow the table without a
' reload. To add a record, call NuevoRegistro, set the properties, then call Agregar; to edit one,
' load a row, change the properties, then call Guardar.
Imports System.Data
Imports System.Data.SqlClient
Public Class clsTablaMAEEOC
    ''' <summary>
    ''' New keeps this value because it is not empty. The ConnectionString, DireccionDatos and
    ''' ProveedorDeDatos setters replace it, and EjecutaQry and RecargaDatosTabla append
    ''' ParametrosConexion to it.
    ''' </summary>
    Private lcl_ConnectionString As String = " uid=<usuario>;pwd=<password>;database=rd083bd02;language=Español;address=tcp:db.example,8058;"

    ''' <summary>
    ''' The SQL statements below name MAEEOC directly; this value is only returned by Tabla.
    ''' </summary>
    Private lcl_Tabla As String = "MAEEOC"
    ''' <summary>
    ''' Filled from the Data Source key by the ConnectionString setter, and used by the
    ''' DireccionDatos and ProveedorDeDatos setters to rebuild the connection string.
    ''' </summary>
    Private lcl_DireccionDatos As String = ""
    Private lcl_ProveedorDeDatos As String = ""
    ''' <summary>
    ''' -1 means no current row; RecargaDatosTabla sets it to 0 or -1, and the Move methods and
    ''' Buscar move it.
    ''' </summary>
    Private lcl_Indice As Integer = -1                  'nos da la posición actual dentro del datatable
    ''' <summary>
    ''' Set only by RecargaDatosTabla, from the row count Fill returns, and by CuentaRegistros.
    ''' Agregar's in-memory branch, Eliminar and EjecutaQry change Datos without updating it.
    ''' </summary>
    Private lcl_CantidadRegistros As Integer            'cantidad de registros de la tabla datatable
    ''' <summary>
    ''' BOF and EOF are set only by the Move methods; CargaDatos, Buscar and the Indice setter leave
    ''' them as they are.
    ''' </summary>
    Private lcl_BOF As Boolean                          'indica si se está al principio del datatable
    Private lcl_EOF As Boolean                          'indica si se está al final del datatable
    ''' <summary>
    ''' EjecutaQry attaches these to the select command with a For Each typed as SqlParameter, so
    ''' every item must be a SqlParameter or the loop throws.
    ''' </summary>
    Private lcl_Parametros As New Collection
    Private lcl_CampoClave As String = "NroOrdenCompra"
    Private lcl_NroOrdenCompra As Integer
    ''' <summary>
    ''' Nothing after LimpiaDatos, NuevoRegistro or a load from a Datos with no NroOrdenCompra
    ''' column; Guardar then falls back to lcl_NroOrdenCompra.
    ''' </summary>
    Private lcl_NroOrdenCompraOriginal As Integer?       'el numero de la fila cargada, con el que Guardar la busca
    Private lcl_Sucursal As String
    Private lcl_IdSucursalCliente As Integer
    Private lcl_RutProveedor As String
    Private lcl_CodigoProveedor As String
    Private lcl_FechaIngreso As Date
    Private lcl_Neto As Double
    Private lcl_Iva As Double
    Private lcl_Total As Double
    Private lcl_NombreFantasia As String
    Private lcl_RazonSocial As String
    Private lcl_XML As String
    Private lcl_CondicionPago As String

    ''' <summary>
    ''' Public and shared with callers. Agregar and Guardar write all thirteen columns by name, so
    ''' they need the full column set that RecargaDatosTabla's SELECT * provides.
    ''' </summary>
    Public Datos As New DataTable
    ''' <summary>
    ''' One connection serves every command; the methods open it per call and close it before a
    ''' normal return.
    ''' </summary>
    Public oCon As New SqlClient.SqlConnection
    ''' <summary>
    ''' True from NuevoRegistro until Cancelar, or until Agregar appends its row to a non-empty
    ''' Datos.
    ''' </summary>
    Private lcl_Nuevo As Boolean = False

    Public Property CondicionPago() As String
        Get
            CondicionPago = lcl_CondicionPago
        End Get
        Set(ByVal value As String)
            lcl_CondicionPago = value
        End Set
    End Property

    Public Property Parametros() As Collection
        Get
            Parametros = lcl_Parametros
        End Get
        Set(ByVal value As Collection)
            lcl_Parametros = value
        End Set
    End Property

    Public Property Nuevo() As Boolean
        Get
            Nuevo = lcl_Nuevo
        End Get
        Set(ByVal value As Boolean)
            lcl_Nuevo = value
        End Set
    End Property

    ''' <summary>
    ''' Indice is left as it is, so Cancelar returns to the row that was current before the new
    ''' record began.
    ''' </summary>
    Public Sub NuevoRegistro()
        lcl_Nuevo = True
        LimpiaDatos()
    End Sub

    ''' <summary>
    ''' The current row is reloaded into the fields, so an edit or a new record is dropped; the
    ''' rows in Datos stay.
    ''' </summary>
    Public Sub Cancelar()
        lcl_Nuevo = False
        LimpiaDatos()
        CargaDatos(lcl_Indice)
    End Sub

    ''' <summary>
    ''' Unlike CantidadRegistros, this is always the live row count of Datos.
    ''' </summary>
    Public ReadOnly Property Count() As Integer
        Get
            Return Datos.Rows.Count
        End Get
    End Property

    Public ReadOnly Property BOF() As Boolean
        Get
            Return lcl_BOF
        End Get
    End Property

    Public ReadOnly Property EOF() As Boolean
        Get
            Return lcl_EOF
        End Get
    End Property

    Public Property Indice() As Integer
        Get
            Return lcl_Indice
        End Get
        Set(ByVal vIndice As Integer)
            ' Only values above CantidadRegistros are ignored. That count comes from the last
            ' reload or CuentaRegistros, not from the rows now in Datos. A value with no row in
            ' Datos, such as CantidadRegistros itself or a negative one, leaves every field blank.
            If vIndice > lcl_CantidadRegistros Then
                Exit Property
            End If
            lcl_Indice = vIndice
            Me.CargaDatos(vIndice)
        End Set
    End Property

    ''' <summary>
    ''' The fields are blanked first, so an index out of range, or an empty Datos, leaves a blank
    ''' record. A column that the last query did not return keeps its blank value, so a narrow
    ''' EjecutaQry select loads only part of the record. DBNull becomes 0, an empty string, or the
    ''' noon time #12:00:00#.
    ''' </summary>
    Public Sub CargaDatos(ByVal vIndice As Integer)
        LimpiaDatos()

        ' The index is checked before any row is read, so the IIf calls below, which evaluate both
        ' branches, always read a row that exists.
        If Datos.Rows.Count = 0 Or vIndice >= Datos.Rows.Count Or vIndice < 0 Then Exit Sub

        If Datos.Columns.Contains("NroOrdenCompra") Then
            lcl_NroOrdenCompra = IIf(IsDBNull(Datos.Rows(vIndice).Item("NroOrdenCompra")), 0, Datos.Rows(vIndice).Item("NroOrdenCompra"))
            ' The loaded number is kept separately so that Guardar can find this row after
            ' NroOrdenCompra is edited.
            lcl_NroOrdenCompraOriginal = lcl_NroOrdenCompra
        End If
        If Datos.Columns.Contains("Sucursal") Then
            lcl_Sucursal = IIf(IsDBNull(Datos.Rows(vIndice).Item("Sucursal")), "", Datos.Rows(vIndice).Item("Sucursal"))
        End If
        If Datos.Columns.Contains("IdSucursalCliente") Then
            lcl_IdSucursalCliente = IIf(IsDBNull(Datos.Rows(vIndice).Item("IdSucursalCliente")), 0, Datos.Rows(vIndice).Item("IdSucursalCliente"))
        End If
        If Datos.Columns.Contains("RutProveedor") Then
            lcl_RutProveedor = IIf(IsDBNull(Datos.Rows(vIndice).Item("RutProveedor")), "", Datos.Rows(vIndice).Item("RutProveedor"))
        End If
        If Datos.Columns.Contains("CodigoProveedor") Then
            lcl_CodigoProveedor = IIf(IsDBNull(Datos.Rows(vIndice).Item("CodigoProveedor")), "", Datos.Rows(vIndice).Item("CodigoProveedor"))
        End If
        If Datos.Columns.Contains("FechaIngreso") Then
            ' #12:00:00# carries the default date, 0001-01-01. Both it and LimpiaDatos's Nothing
            ' are formatted as 0001-01-01 by Agregar and Guardar.
            lcl_FechaIngreso = IIf(IsDBNull(Datos.Rows(vIndice).Item("FechaIngreso")), #12:00:00#, Datos.Rows(vIndice).Item("FechaIngreso"))
        End If
        If Datos.Columns.Contains("Neto") Then
            lcl_Neto = IIf(IsDBNull(Datos.Rows(vIndice).Item("Neto")), 0, Datos.Rows(vIndice).Item("Neto"))
        End If
        If Datos.Columns.Contains("Iva") Then
            lcl_Iva = IIf(IsDBNull(Datos.Rows(vIndice).Item("Iva")), 0, Datos.Rows(vIndice).Item("Iva"))
        End If
        If Datos.Columns.Contains("Total") Then
            lcl_Total = IIf(IsDBNull(Datos.Rows(vIndice).Item("Total")), 0, Datos.Rows(vIndice).Item("Total"))
        End If
        If Datos.Columns.Contains("NombreFantasia") Then
            lcl_NombreFantasia = IIf(IsDBNull(Datos.Rows(vIndice).Item("NombreFantasia")), "", Datos.Rows(vIndice).Item("NombreFantasia"))
        End If
        If Datos.Columns.Contains("RazonSocial") Then
            lcl_RazonSocial = IIf(IsDBNull(Datos.Rows(vIndice).Item("RazonSocial")), "", Datos.Rows(vIndice).Item("RazonSocial"))
        End If
        If Datos.Columns.Contains("XML") Then
            lcl_XML = IIf(IsDBNull(Datos.Rows(vIndice).Item("XML")), "", Datos.Rows(vIndice).Item("XML"))
        End If
        If Datos.Columns.Contains("CondicionPago") Then
            lcl_CondicionPago = IIf(IsDBNull(Datos.Rows(vIndice).Item("CondicionPago")), "", Datos.Rows(vIndice).Item("CondicionPago"))
        End If
    End Sub

    ''' <summary>
    ''' At the last row the cursor stays put, EOF is set and the fields are not reloaded. With 3
    ''' rows and Indice 2, 2 &gt;= 2, so EOF is set. With 3 rows and Indice -1, -1 &gt;= 2 is false,
    ''' so the cursor moves to row 0. With no rows, -1 &gt;= -1, so EOF is set.
    ''' </summary>
    Public Sub MoveNext()             'Avanza una posición
        If lcl_Indice >= Datos.Rows.Count - 1 Then
            lcl_BOF = False
            lcl_EOF = True
            Exit Sub
        Else
            lcl_BOF = False
            lcl_EOF = False
            lcl_Indice = lcl_Indice + 1
            CargaDatos(lcl_Indice)
        End If
    End Sub

    ''' <summary>
    ''' At row 0, or at -1 when no row is current, BOF is set without moving or reloading the
    ''' fields.
    ''' </summary>
    Public Sub MovePrevious()         'retrocede una posición
        If lcl_Indice <= 0 Then
            lcl_BOF = True
            lcl_EOF = False
            Exit Sub
        Else
            lcl_EOF = False
            lcl_BOF = False
            lcl_Indice = lcl_Indice - 1
            CargaDatos(lcl_Indice)
        End If
    End Sub

    ''' <summary>
    ''' On an empty Datos both flags are set, and Indice and the fields are left unchanged.
    ''' </summary>
    Public Sub MoveLast()
        If Datos.Rows.Count = 0 Then
            lcl_BOF = True
            lcl_EOF = True
        Else
            lcl_BOF = False
            lcl_EOF = False
            lcl_Indice = Datos.Rows.Count - 1
            CargaDatos(lcl_Indice)
        End If
    End Sub

    ''' <summary>
    ''' On an empty Datos both flags are set, and Indice and the fields are left unchanged.
    ''' </summary>
    Public Sub MoveFirst()
        If Datos.Rows.Count = 0 Then
            lcl_BOF = True
            lcl_EOF = True
        Else
            lcl_BOF = False
            lcl_EOF = False
            lcl_Indice = 0
            CargaDatos(lcl_Indice)
        End If
    End Sub

    ''' <summary>
    ''' Gives the same blanks that CargaDatos uses for DBNull, except FechaIngreso, which becomes
    ''' midnight instead of noon. Indice is not touched.
    ''' </summary>
    Private Sub LimpiaDatos()
        lcl_NroOrdenCompra = 0
        lcl_NroOrdenCompraOriginal = Nothing
        lcl_Sucursal = ""
        lcl_IdSucursalCliente = 0
        lcl_RutProveedor = ""
        lcl_CodigoProveedor = ""
        lcl_FechaIngreso = Nothing
        lcl_Neto = 0
        lcl_Iva = 0
        lcl_Total = 0
        lcl_NombreFantasia = ""
        lcl_RazonSocial = ""
        lcl_XML = ""
        lcl_CondicionPago = ""
    End Sub

    Public Property NroOrdenCompra() As Integer
        Get
            NroOrdenCompra = lcl_NroOrdenCompra
        End Get
        Set(ByVal value As Integer)
            lcl_NroOrdenCompra = value
        End Set
    End Property
    Public Property Sucursal() As String
        Get
            Sucursal = lcl_Sucursal
        End Get
        Set(ByVal value As String)
            lcl_Sucursal = value
        End Set
    End Property
    Public Property IdSucursalCliente() As Integer
        Get
            IdSucursalCliente = lcl_IdSucursalCliente
        End Get
        Set(ByVal value As Integer)
            lcl_IdSucursalCliente = value
        End Set
    End Property
    Public Property RutProveedor() As String
        Get
            RutProveedor = lcl_RutProveedor
        End Get
        Set(ByVal value As String)
            lcl_RutProveedor = value
        End Set
    End Property
    Public Property CodigoProveedor() As String
        Get
            CodigoProveedor = lcl_CodigoProveedor
        End Get
        Set(ByVal value As String)
            lcl_CodigoProveedor = value
        End Set
    End Property
    Public Property FechaIngreso() As Date
        Get
            FechaIngreso = lcl_FechaIngreso
        End Get
        Set(ByVal value As Date)
            lcl_FechaIngreso = value
        End Set
    End Property
    Public Property Neto() As Double
        Get
            Neto = lcl_Neto
        End Get
        Set(ByVal value As Double)
            lcl_Neto = value
        End Set
    End Property
    Public Property Iva() As Double
        Get
            Iva = lcl_Iva
        End Get
        Set(ByVal value As Double)
            lcl_Iva = value
        End Set
    End Property
    Public Property Total() As Double
        Get
            Total = lcl_Total
        End Get
        Set(ByVal value As Double)
            lcl_Total = value
        End Set
    End Property
    Public Property NombreFantasia() As String
        Get
            NombreFantasia = lcl_NombreFantasia
        End Get
        Set(ByVal value As String)
            lcl_NombreFantasia = value
        End Set
    End Property
    Public Property RazonSocial() As String
        Get
            RazonSocial = lcl_RazonSocial
        End Get
        Set(ByVal value As String)
            lcl_RazonSocial = value
        End Set
    End Property
    Public Property XML() As String
        Get
            XML = lcl_XML
        End Get
        Set(ByVal value As String)
            lcl_XML = value
        End Set
    End Property

    ''' <summary>
    ''' This can differ from Count; see lcl_CantidadRegistros for when it is refreshed.
    ''' </summary>
    Public ReadOnly Property CantidadRegistros() As Integer
        Get
            CantidadRegistros = lcl_CantidadRegistros
        End Get
    End Property

    Public Property ConnectionString() As String
        Get
            ConnectionString = lcl_ConnectionString
        End Get
        Set(ByVal vNewValue As String)
            lcl_ConnectionString = vNewValue
            ' The OleDb builder only parses the Provider and Data Source keys into their fields;
            ' SqlConnection gets the string unchanged. A malformed string throws here, after
            ' lcl_ConnectionString has changed but before oCon has. Setting oCon.ConnectionString
            ' while the connection is open throws too; the methods close oCon between calls.
            Dim oCadCon As New OleDb.OleDbConnectionStringBuilder(vNewValue)

            lcl_ProveedorDeDatos = oCadCon.Provider
            lcl_DireccionDatos = oCadCon.DataSource
            oCon.ConnectionString = vNewValue
        End Set
    End Property

    Public ReadOnly Property Tabla() As String
        Get
            Tabla = lcl_Tabla
        End Get
    End Property

    Public Property ProveedorDeDatos() As String

        Get
            ProveedorDeDatos = lcl_ProveedorDeDatos
        End Get
        Set(ByVal valor As String)
            ' As in DireccionDatos, the new string holds only Data Source, taken from
            ' lcl_DireccionDatos; valor is stored only in lcl_ProveedorDeDatos.
            Dim nuevaCadenaConexion As SqlClient.SqlConnectionStringBuilder

            lcl_ProveedorDeDatos = valor
            nuevaCadenaConexion = New SqlClient.SqlConnectionStringBuilder
            nuevaCadenaConexion.DataSource = lcl_DireccionDatos
            lcl_ConnectionString = nuevaCadenaConexion.ConnectionString
            oCon.ConnectionString = lcl_ConnectionString
        End Set
    End Property

    Public Property DireccionDatos() As String
        Get
            DireccionDatos = lcl_DireccionDatos
        End Get
        Set(ByVal valor As String)
            ' This rebuilds the connection string from the data source alone, dropping every
            ' other setting. The provider stays in its field: SqlConnection takes no Provider key.
            Dim nuevaCadenaConexion As SqlClient.SqlConnectionStringBuilder

            lcl_DireccionDatos = valor
            nuevaCadenaConexion = New SqlClient.SqlConnectionStringBuilder
            nuevaCadenaConexion.DataSource = lcl_DireccionDatos
            lcl_ConnectionString = nuevaCadenaConexion.ConnectionString
            oCon.ConnectionString = lcl_ConnectionString
        End Set
    End Property

    ''' <summary>
    ''' A suffix that EjecutaQry or RecargaDatosTabla appends once, verbatim, to the connection
    ''' string and then clears. Because it is appended as is, it needs its own separators. For
    ''' example, "…;" followed by "Connect Timeout=30;" gives "…;Connect Timeout=30;". Each later
    ''' value is appended after the earlier ones.
    ''' </summary>
    Public Property ParametrosConexion() As String
        Get
            ParametrosConexion = lcl_ParametrosConexion
        End Get
        Set(ByVal vNewValue As String)
            lcl_ParametrosConexion = vNewValue
        End Set
    End Property

    Private lcl_ParametrosConexion As String


    Public Function Buscar(ByVal sValorClave As String) As Integer
        Dim oFilas() As DataRow
        Dim iResultados As Integer

        ' The key is quoted, and Select converts it to the column type. A value containing a
        ' single quote breaks the filter expression. Indice moves to the match, so MoveNext and
        ' MovePrevious continue from there.
        oFilas = Datos.Select("NroOrdenCompra = '" & sValorClave & "'")
        ' Returns the number of matches, but only the first row that Select returns becomes
        ' current. With no match, Indice and the fields are left unchanged.
        iResultados = oFilas.Count
        If iResultados > 0 Then
            lcl_Indice = Datos.Rows.IndexOf(oFilas(0))
            CargaDatos(lcl_Indice)
        End If
        Return iResultados
    End Function
    ''' <summary>
    ''' Brackets allow a column name that contains spaces; the quoted value is converted to the
    ''' column type by Select.
    ''' </summary>
    Public Function Buscar(ByVal sValorClave As String, ByVal sCampo As String) As Integer
        Dim oFilas() As DataRow
        Dim iResultados As Integer
        oFilas = Datos.Select("[" & sCampo & "] = '" & sValorClave & "'")
        iResultados = oFilas.Count
        If iResultados > 0 Then
            lcl_Indice = Datos.Rows.IndexOf(oFilas(0))
            CargaDatos(lcl_Indice)
        End If
        Return iResultados
    End Function

    ''' <summary>
    ''' The number is appended unquoted; an Integer has no decimal separator, so the current culture
    ''' does not affect the filter.
    ''' </summary>
    Public Function Buscar(ByVal iValorClave As Integer, ByVal sCampo As String) As Integer
        Dim oFilas() As DataRow
        Dim iResultados As Integer
        oFilas = Datos.Select("[" & sCampo & "] = " & iValorClave)
        iResultados = oFilas.Count
        If iResultados > 0 Then
            lcl_Indice = Datos.Rows.IndexOf(oFilas(0))
            CargaDatos(lcl_Indice)
        End If
        Return iResultados
    End Function

    ''' <summary>
    ''' As with the Integer overload, the Long is appended unquoted and needs no decimal correction.
    ''' </summary>
    Public Function Buscar(ByVal lValorClave As Long, ByVal sCampo As String) As Integer
        Dim oFilas() As DataRow
        Dim iResultados As Integer
        oFilas = Datos.Select("[" & sCampo & "] = " & lValorClave)
        iResultados = oFilas.Count
        If iResultados > 0 Then
            lcl_Indice = Datos.Rows.IndexOf(oFilas(0))
            CargaDatos(lcl_Indice)
        End If
        Return iResultados
    End Function

    ''' <summary>
    ''' Filter expressions expect "." as the decimal point. With a comma culture, 1,5 is sent as
    ''' "1.5" through CorrigeDecimal.
    ''' </summary>
    Public Function Buscar(ByVal dValorClave As Double, ByVal sCampo As String) As Integer
        Dim oFilas() As DataRow
        Dim iResultados As Integer
        oFilas = Datos.Select("[" & sCampo & "] = " & CorrigeDecimal(dValorClave))
        iResultados = oFilas.Count
        If iResultados > 0 Then
            lcl_Indice = Datos.Rows.IndexOf(oFilas(0))
            CargaDatos(lcl_Indice)
        End If
        Return iResultados
    End Function

    ''' <summary>
    ''' Adds one to the first column of the last row. If that value is 41, the result is 42. It
    ''' follows row order, not the largest value, and gives 0 when Datos is empty.
    ''' </summary>
    Private Function NuevoIndice() As Integer
        Dim vValor As Integer = 0
        If Datos.Rows.Count = 0 Then
            vValor = 0
        Else
            vValor = Datos.Rows(Datos.Rows.Count - 1).Item(0) + 1
        End If
        Return vValor
    End Function

    ''' <summary>
    ''' Numbers and the date are written into the SQL text, and the text columns are sent as
    ''' parameters. The date uses an ODBC {d 'yyyy-MM-dd'} literal, so the time of day is dropped.
    ''' </summary>
    Public Function Agregar() As Integer
        oCon.Open()
        Dim comandoSQL As New SqlClient.SqlDataAdapter("", oCon)
        Dim Resultado As Integer

        ' The field itself is shortened to 50 characters, so both the table and the row added to
        ' Datos receive the shortened text. .Length requires RazonSocial not to be Nothing.
        If lcl_RazonSocial.Length > 50 Then
            lcl_RazonSocial = lcl_RazonSocial.Substring(0, 50)
        End If
        comandoSQL.InsertCommand = New SqlClient.SqlCommand("INSERT INTO MAEEOC (NroOrdenCompra,Sucursal,IdSucursalCliente,RutProveedor,CodigoProveedor,FechaIngreso,Neto,Iva,Total,NombreFantasia,RazonSocial,XML,CondicionPago)" & _
                                                    "VALUES(" & _
                                                    lcl_NroOrdenCompra.ToString & "," &
                                                    "@Sucursal," &
                                                    lcl_IdSucursalCliente.ToString & "," &
                                                    "@RutProveedor," &
                                                    "@CodigoProveedor," &
                                                    "{d '" & Format(lcl_FechaIngreso, "yyyy-MM-dd") & "'}," &
                                                    CorrigeDecimal(lcl_Neto) & "," &
                                                    CorrigeDecimal(lcl_Iva) & "," &
                                                    CorrigeDecimal(lcl_Total) & "," &
                                                    "@NombreFantasia," &
                                                    "@RazonSocial," &
                                                    "@XML," &
                                                    "@CondicionPago" &
                                                    ")", oCon)
        ' If(…, "") turns Nothing into an empty string so that every parameter carries a value.
        comandoSQL.InsertCommand.Parameters.AddWithValue("@Sucursal", If(lcl_Sucursal, ""))
        comandoSQL.InsertCommand.Parameters.AddWithValue("@RutProveedor", If(lcl_RutProveedor, ""))
        comandoSQL.InsertCommand.Parameters.AddWithValue("@CodigoProveedor", If(lcl_CodigoProveedor, ""))
        comandoSQL.InsertCommand.Parameters.AddWithValue("@NombreFantasia", If(lcl_NombreFantasia, ""))
        comandoSQL.InsertCommand.Parameters.AddWithValue("@RazonSocial", lcl_RazonSocial)
        ' A single quote is stored as a double-quote character, so "it's" is written as it"s. The
        ' row added to Datos keeps the unchanged text until the next reload.
        comandoSQL.InsertCommand.Parameters.AddWithValue("@XML", lcl_XML.Replace("'", Chr(34)))
        comandoSQL.InsertCommand.Parameters.AddWithValue("@CondicionPago", If(lcl_CondicionPago, ""))

        ' A failure is shown to the user, leaves Resultado at 0 and Datos as it was.
        Try
            Resultado = comandoSQL.InsertCommand.ExecuteNonQuery()
        Catch ex As Exception
            MsgBox(ex.Message)
            Resultado = 0
        End Try

        comandoSQL.Dispose()
        oCon.Close()
        ' When no row was inserted, or the command failed, Datos is left as it was.
        If Resultado = 0 Then Return Resultado

        ' An empty Datos is refilled with the whole table, and the fields are reloaded from its
        ' first row, which need not be the new record. CantidadRegistros is updated only on this
        ' branch.
        If Datos.Rows.Count = 0 Then
            'Recargar todo
            RecargaDatosTabla()
            MoveFirst()
        Else
            Dim oFila As DataRow

            ' NewRow follows the schema of Datos, so each column named below must exist. The row
            ' is left in the Added state and appended at the end, and Indice does not move to it.
            oFila = Datos.NewRow
            oFila.BeginEdit()
            oFila.Item("NroOrdenCompra") = lcl_NroOrdenCompra
            oFila.Item("Sucursal") = lcl_Sucursal
            oFila.Item("IdSucursalCliente") = lcl_IdSucursalCliente
            oFila.Item("RutProveedor") = lcl_RutProveedor
            oFila.Item("CodigoProveedor") = lcl_CodigoProveedor
            oFila.Item("FechaIngreso") = lcl_FechaIngreso
            oFila.Item("Neto") = lcl_Neto
            oFila.Item("Iva") = lcl_Iva
            oFila.Item("Total") = lcl_Total
            oFila.Item("NombreFantasia") = lcl_NombreFantasia
            oFila.Item("RazonSocial") = lcl_RazonSocial
            oFila.Item("XML") = lcl_XML
            oFila.Item("CondicionPago") = lcl_CondicionPago

            oFila.EndEdit()
            Datos.Rows.Add(oFila)
            ' From here on, Guardar addresses the inserted order by this number.
            lcl_NroOrdenCompraOriginal = lcl_NroOrdenCompra
            lcl_Nuevo = False
        End If

        Return Resultado
    End Function

    Public Function Guardar() As Integer

        oCon.Open()

        Dim oFilas() As DataRow
        Dim comandoSQL As New SqlClient.SqlDataAdapter("", oCon)

        ' The WHERE clause takes the number of the row as it was loaded, so a changed order number
        ' moves that row and does not overwrite another order.
        Dim iClave As Integer = If(lcl_NroOrdenCompraOriginal, lcl_NroOrdenCompra)
        ' The values are built into the statement the same way as in Agregar. Only the WHERE
        ' clause uses iClave.
        comandoSQL.UpdateCommand = New SqlClient.SqlCommand("UPDATE MAEEOC SET " &
                          "MAEEOC.NroOrdenCompra = " & lcl_NroOrdenCompra.ToString & ", " &
                          "MAEEOC.Sucursal = @Sucursal, " &
                          "MAEEOC.IdSucursalCliente = " & lcl_IdSucursalCliente.ToString & ", " &
                          "MAEEOC.RutProveedor = @RutProveedor, " &
                          "MAEEOC.CodigoProveedor = @CodigoProveedor, " &
                          "MAEEOC.FechaIngreso = {d '" & Format(lcl_FechaIngreso, "yyyy-MM-dd") & "'}, " &
                          "MAEEOC.Neto = " & CorrigeDecimal(lcl_Neto) & ", " &
                          "MAEEOC.Iva = " & CorrigeDecimal(lcl_Iva) & ", " &
                          "MAEEOC.Total = " & CorrigeDecimal(lcl_Total) & ", " &
                          "MAEEOC.NombreFantasia = @NombreFantasia, " &
                          "MAEEOC.RazonSocial = @RazonSocial, " &
                          "MAEEOC.XML = @XML, " &
                          "MAEEOC.CondicionPago = @CondicionPago " &
                          "WHERE MAEEOC.NroOrdenCompra = " & iClave.ToString, oCon)
        comandoSQL.UpdateCommand.Parameters.AddWithValue("@Sucursal", If(lcl_Sucursal, ""))
        comandoSQL.UpdateCommand.Parameters.AddWithValue("@RutProveedor", If(lcl_RutProveedor, ""))
        comandoSQL.UpdateCommand.Parameters.AddWithValue("@CodigoProveedor", If(lcl_CodigoProveedor, ""))
        comandoSQL.UpdateCommand.Parameters.AddWithValue("@NombreFantasia", If(lcl_NombreFantasia, ""))
        comandoSQL.UpdateCommand.Parameters.AddWithValue("@RazonSocial", If(lcl_RazonSocial, ""))
        comandoSQL.UpdateCommand.Parameters.AddWithValue("@XML", lcl_XML.Replace("'", Chr(34)))
        comandoSQL.UpdateCommand.Parameters.AddWithValue("@CondicionPago", If(lcl_CondicionPago, ""))

        Dim Resultado As Integer
        Try
            Resultado = comandoSQL.UpdateCommand.ExecuteNonQuery()
        Catch ex As Exception
            MsgBox(ex.Message)
            Resultado = 0
        End Try

        comandoSQL.Dispose()
        oCon.Close()
        ' A failed UPDATE leaves Datos as it was.
        If Resultado = 0 Then Return Resultado
        ' The original key is updated only after a successful UPDATE, so a retried Guardar still
        ' finds the row.
        lcl_NroOrdenCompraOriginal = lcl_NroOrdenCompra

        ' The row is looked up in Datos by the old key. If Datos has no such row, oFilas(0)
        ' throws, and the empty Catch swallows it. The table is then updated, Datos is not, and
        ' Resultado is still returned.
        Try
            oFilas = Datos.Select("NroOrdenCompra = " & iClave.ToString)
            oFilas(0).BeginEdit()
            oFilas(0).Item("NroOrdenCompra") = lcl_NroOrdenCompra
            oFilas(0).Item("Sucursal") = lcl_Sucursal
            oFilas(0).Item("IdSucursalCliente") = lcl_IdSucursalCliente
            oFilas(0).Item("RutProveedor") = lcl_RutProveedor
            oFilas(0).Item("CodigoProveedor") = lcl_CodigoProveedor
            oFilas(0).Item("FechaIngreso") = lcl_FechaIngreso
            oFilas(0).Item("Neto") = lcl_Neto
            oFilas(0).Item("Iva") = lcl_Iva
            oFilas(0).Item("Total") = lcl_Total
            oFilas(0).Item("NombreFantasia") = lcl_NombreFantasia
            oFilas(0).Item("RazonSocial") = lcl_RazonSocial
            oFilas(0).Item("XML") = lcl_XML
            oFilas(0).Item("CondicionPago") = lcl_CondicionPago

            oFilas(0).EndEdit()
            ' AcceptChanges marks the edited row Unchanged, because the change is already in the
            ' database.
            oFilas(0).AcceptChanges()
        Catch ex As Exception

        End Try

        Return Resultado
    End Function

    Public Function Eliminar() As Integer
        oCon.Open()
        Dim oFilas() As DataRow
        Dim comandoSQL As New SqlClient.SqlDataAdapter("", oCon)
        ' The key is the current lcl_NroOrdenCompra, not lcl_NroOrdenCompraOriginal.
        comandoSQL.DeleteCommand = New SqlClient.SqlCommand("DELETE FROM MAEEOC WHERE NroOrdenCompra = " & lcl_NroOrdenCompra.ToString & "", oCon)
        Dim Resultado As Integer
        Try
            Resultado = comandoSQL.DeleteCommand.ExecuteNonQuery()
        Catch ex As Exception
            MsgBox(ex.Message)
            Resultado = 0
        End Try
        ' The loaded row with this number, if any, is removed from Datos only when the DELETE
        ' succeeded, and the fields and Indice are left as they were.
        oFilas = Datos.Select("NroOrdenCompra = '" & lcl_NroOrdenCompra & "'")
        ' Indice is not adjusted. With 3 rows, Indice 2 and the last row deleted, Indice now
        ' points past the 2 rows that remain.
        If Resultado > 0 AndAlso oFilas.Count > 0 Then Datos.Rows.Remove(oFilas(0))
        comandoSQL.Dispose()
        oCon.Close()
        Return Resultado
    End Function

    ''' <summary>
    ''' Returns the rows filled or affected, or 0 after a failure, which is shown in a message box.
    ''' Neither Indice nor CantidadRegistros is updated, so after a select, call MoveFirst or
    ''' CargaDatos to load a record.
    ''' </summary>
    Public Function EjecutaQry(ByVal StringQry As String) As Integer
        Dim comandoSQL As SqlClient.SqlDataAdapter
        Dim Resultado As Integer = 0
        Dim Parametro As SqlClient.SqlParameter

        ' A pending ParametrosConexion is merged into the connection string once, then cleared.
        If lcl_ParametrosConexion <> "" Then
            lcl_ConnectionString = lcl_ConnectionString & lcl_ParametrosConexion
            lcl_ParametrosConexion = ""
            oCon.ConnectionString = lcl_ConnectionString
        End If
        oCon.Open()

        ' Constructing the adapter with command text creates its SelectCommand, which the loop
        ' below needs in order to add parameters.
        comandoSQL = New SqlClient.SqlDataAdapter("", oCon)

        ' Parameters from Parametros are attached only to the select command, so the insert,
        ' update and delete branches below run without them. SqlClient lets a parameter sit in one
        ' collection at a time, so they are released again at the end for the next call.
        For Each Parametro In lcl_Parametros
            comandoSQL.SelectCommand.Parameters.Add(Parametro)
        Next

        ' The query type comes from its first six characters in lowercase. "SELECT …" matches
        ' "select". " select" with a leading space or "exec …" falls to Case Else, which also
        ' fills Datos.
        Select Case LCase(Left(StringQry, 6))
            Case "select"
                comandoSQL.SelectCommand.CommandText = StringQry
                ' The rows are cleared so that the result replaces them, but the columns stay. By
                ' default Fill adds new columns and keeps earlier ones as DBNull, which CargaDatos
                ' loads as blanks. If the query fails, Datos is left empty.
                Datos.Rows.Clear()
                Try
                    Resultado = comandoSQL.Fill(Datos)
                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try
            Case "insert"
                comandoSQL.InsertCommand = New SqlClient.SqlCommand(StringQry, oCon)
                Try
                    Resultado = comandoSQL.InsertCommand.ExecuteNonQuery()
                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try
            Case "update"
                comandoSQL.UpdateCommand = New SqlClient.SqlCommand(StringQry, oCon)
                Try
                    Resultado = comandoSQL.UpdateCommand.ExecuteNonQuery()
                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try
            Case "delete"
                comandoSQL.DeleteCommand = New SqlClient.SqlCommand(StringQry, oCon)
                Try
                    Resultado = comandoSQL.DeleteCommand.ExecuteNonQuery()
                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try
            Case Else
                'Si no es ninguno de los tipos de consulta, sera una consulta con parametros
                comandoSQL.SelectCommand.CommandText = StringQry
                ' Same as the select branch: rows are cleared, earlier columns are kept, and a
                ' failure leaves Datos empty.
                Datos.Rows.Clear()
                Try
                    Resultado = comandoSQL.Fill(Datos)
                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try
        End Select
        comandoSQL.SelectCommand.Parameters.Clear()
        comandoSQL.Dispose()
        oCon.Close()
        Return Resultado
    End Function

    ''' <summary>
    ''' Field initializers run before this body, so lcl_ConnectionString already holds its default
    ''' and the builder's result is used only when that default is empty.
    ''' </summary>
    Public Sub New()
        Dim oCadCon As New OleDb.OleDbConnectionStringBuilder
        oCadCon.DataSource = lcl_DireccionDatos
        oCadCon.Provider = lcl_ProveedorDeDatos

        If lcl_ConnectionString = "" Then
            lcl_ConnectionString = oCadCon.ConnectionString
        End If

        oCon.ConnectionString = lcl_ConnectionString
    End Sub
    ''' <summary>
    ''' Datos.Clear removes the rows but keeps the columns. Fill opens oCon itself when it is
    ''' closed. Indice is reset to 0 or -1, but the fields are not loaded and BOF and EOF are not
    ''' reset, so call MoveFirst to load the first record.
    ''' </summary>
    Public Sub RecargaDatosTabla()
        Dim comandoSQL As SqlClient.SqlDataAdapter
        If lcl_ParametrosConexion <> "" Then
            lcl_ConnectionString = lcl_ConnectionString & lcl_ParametrosConexion
            lcl_ParametrosConexion = ""
            oCon.ConnectionString = lcl_ConnectionString
        End If
        comandoSQL = New SqlClient.SqlDataAdapter("SELECT * FROM MAEEOC", oCon)
        Datos.Clear()
        lcl_CantidadRegistros = comandoSQL.Fill(Datos)

        comandoSQL.Dispose()
        oCon.Close()

        If Datos.Rows.Count > 0 Then
            lcl_Indice = 0
        Else
            lcl_Indice = -1
        End If
    End Sub

    ''' <summary>
    ''' Brings CantidadRegistros, and with it the upper bound of the Indice setter, back in line
    ''' with Datos after Agregar, Eliminar or EjecutaQry.
    ''' </summary>
    Public Sub CuentaRegistros()
        lcl_CantidadRegistros = Datos.Rows.Count
    End Sub

    Private Function CorrigeDecimal(ByVal vOriginal As String) As String
        Dim vNuevo As String = ""
        Dim separadorDecimal As String

        ' Every occurrence of the culture's decimal separator is replaced, so under a comma
        ' culture 1234,5 becomes "1234.5" for SQL and filter text.
        separadorDecimal = My.Application.Culture.NumberFormat.NumberDecimalSeparator         'el separador se obtiene del computador
        If separadorDecimal <> "." Then                             'si el separador es distinto a "."
            vNuevo = Replace(vOriginal, separadorDecimal, ".")     'debe reemplazarlo
        Else
            vNuevo = vOriginal     'si es "." no lo modifica
        End If
        Return vNuevo
    End Function

    Private Function CorrigeDecimal(ByVal vOriginal As Single) As String
        Dim vNuevo As String = ""
        Dim separadorDecimal As String

        separadorDecimal = My.Application.Culture.NumberFormat.NumberDecimalSeparator         'el separador se obtiene del computador
        If separadorDecimal <> "." Then                             'si el separador es distinto a "."
            ' Assigning the Single to a String formats it with the current culture, which is why
            ' the separator is replaced afterwards.
            vNuevo = vOriginal                                     'lo transforma a string
            vNuevo = Replace(vNuevo, separadorDecimal, ".")     'debe reemplazarlo
        Else
            vNuevo = vOriginal     'si es "." no lo modifica
        End If
        Return vNuevo
    End Function

    Private Function CorrigeDecimal(ByVal vOriginal As Double) As String
        Dim vNuevo As String = ""
        Dim separadorDecimal As String

        separadorDecimal = My.Application.Culture.NumberFormat.NumberDecimalSeparator         'el separador se obtiene del computador
        If separadorDecimal <> "." Then                             'si el separador es distinto a "."
            ' Assigning the Double to a String formats it with the current culture, so 0.19
            ' becomes "0,19" and then "0.19" under a comma culture.
            vNuevo = vOriginal                                     'lo transforma a string
            vNuevo = Replace(vNuevo, separadorDecimal, ".")     'debe reemplazarlo
        Else
            vNuevo = vOriginal     'si es "." no lo modifica
        End If
        Return vNuevo
    End Function

End Class
