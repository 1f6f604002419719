' Holds the rows of the TABCODAL table in memory and exposes one of them at a time as a set of
' editable fields. Datos holds the rows, lcl_Indice points at the current one, and the private
' fields mirror that row's columns. Navigation and search set the index and call CargaDatos, which
' clears the fields through LimpiaDatos and then copies the row in. Agregar, Guardar and Eliminar
' send the fields to SQL Server through parameters from AsignaParametros, then change Datos to
' match so no reload is needed. Each of them opens and closes the shared oCon itself.
' RecargaDatosTabla, or EjecutaQry with a SELECT, must fill Datos before navigation or search can
' find anything.
Imports System.Data.SqlClient
Imports System.Data.OleDb

Public Class clsTablaTABCODAL
    ''' <summary>
    ''' Because this starts non-empty, New keeps it as it is and does not build one from the
    ''' provider and data source fields. The ConnectionString, DireccionDatos and ProveedorDeDatos
    ''' setters replace it.
    ''' </summary>
    Private lcl_ConnectionString As String = "uid=usr_app;pwd=<password>;database=rd083bd02;address=tcp:sql.example,8058;"

    ''' <summary>
    ''' Only the Tabla property returns this value. Every SQL statement in the class names TABCODAL
    ''' literally, so changing this field does not redirect them.
    ''' </summary>
    Private lcl_Tabla As String = "TABCODAL"

    Private lcl_DireccionDatos As String = ""
    Private lcl_ParametrosConexion As String
    Private lcl_ProveedorDeDatos As String = ""
    ''' <summary>
    ''' -1 means no current row. RecargaDatosTabla sets it to 0 or -1, and CargaDatos clears the
    ''' fields for any index outside the rows.
    ''' </summary>
    Private lcl_Indice As Integer = -1
    ''' <summary>
    ''' Only RecargaDatosTabla and CuentaRegistros set this, so it can lag behind Datos after
    ''' Agregar, Eliminar or EjecutaQry. The Indice setter checks against this value, not the live
    ''' row count.
    ''' </summary>
    Private lcl_CantidadRegistros As Int32
    ''' <summary>
    ''' BOF and EOF are set only by the four Move methods. Indice, Buscar and the reload methods
    ''' leave them as they were.
    ''' </summary>
    Private lcl_BOF As Boolean
    Private lcl_EOF As Boolean
    ''' <summary>
    ''' Holds SqlParameter objects that EjecutaQry attaches to its select command and detaches again
    ''' afterwards.
    ''' </summary>
    Private lcl_Parametros As New Collection
    Private lcl_CampoClave As String = "KOPRAL" ' Por definición, la primera llave primaria de la tabla
    Public Datos As New DataTable
    Public oCon As New SqlClient.SqlConnection
    ''' <summary>
    ''' NuevoRegistro sets this, and Cancelar or a successful Agregar into a non-empty Datos clears
    ''' it. No method in this class branches on it.
    ''' </summary>
    Private lcl_Nuevo As Boolean = False
    Private lcl_KOPRAL As String
    Private lcl_KOPRALOriginal As String ' La llave de la fila cargada, con la que Guardar la busca
    Private lcl_KOPR As String
    Private lcl_NOKOPRAL As String
    Private lcl_KOEN As String
    Private lcl_NMARCA As String
    Private lcl_CANTMINCOM As Double
    Private lcl_MULTDECOM As Double
    Private lcl_KOPRAL2 As String
    Private lcl_KOPRAL3 As String
    Private lcl_KOPRAL4 As String
    Private lcl_KOPRAL5 As String
    Private lcl_AUX01 As String
    Private lcl_AUX02 As String
    Private lcl_AUX03 As String
    Private lcl_AUX04 As String
    Private lcl_AUX05 As String
    Private lcl_AUX06 As String
    Private lcl_CONMULTI As Boolean
    Private lcl_UNIMULTI As Integer
    Private lcl_MULTIPLO As Double
    Private lcl_TXTMULTI As String

    Public Property Parametros() As Collection
        Get
            Return lcl_Parametros
        End Get
        Set(ByVal Value As Collection)
            lcl_Parametros = Value
        End Set
    End Property

    Public Property Nuevo() As Boolean
        Get
            Return lcl_Nuevo
        End Get
        Set(ByVal vValore As Boolean)
            lcl_Nuevo = vValore
        End Set
    End Property

    ''' <summary>
    ''' Clears the fields so the caller can fill the properties and call Agregar. The index is left
    ''' alone, so Cancelar can reload the row it was on.
    ''' </summary>
    Public Sub NuevoRegistro()
        lcl_Nuevo = True

        ' Prepara los campos para push de nuevo registro
        LimpiaDatos()
    End Sub

    Public Sub Cancelar()
        ' Retorna los datos al estado anterior
        lcl_Nuevo = False
        ' The fields are reloaded from the current index, and the rows in Datos stay.
        LimpiaDatos()
        ' If no row was current (index -1), CargaDatos returns straight after clearing, so the
        ' fields stay blank.
        CargaDatos(lcl_Indice)
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            ' Reads the live row count of Datos, unlike CantidadRegistros, which holds the last
            ' stored count.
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
            ' Only values above the stored count are ignored. A value equal to it, or a negative
            ' one, is stored, and CargaDatos then just blanks the fields. With 5 rows and a count
            ' of 5, Indice = 5 is kept with empty fields, while Indice = 6 leaves the index
            ' unchanged.
            If vIndice > lcl_CantidadRegistros Then
                Exit Property
            End If
            lcl_Indice = vIndice
            CargaDatos(vIndice)
        End Set
    End Property

    Public Sub CargaDatos(ByVal vIndice As Integer)
        LimpiaDatos()
        ' An empty table, or an index past the end or below zero, leaves every field as
        ' LimpiaDatos set it, with lcl_KOPRALOriginal at Nothing.
        If Datos.Rows.Count = 0 Or vIndice >= Datos.Rows.Count Or vIndice < 0 Then Exit Sub

        ' Each column is copied only if Datos has it, so a SELECT through EjecutaQry that returns
        ' fewer columns leaves the rest at their cleared defaults. DBNull becomes "" for text and
        ' 0 for numbers.
        If Datos.Columns.Contains("KOPRAL") Then lcl_KOPRAL = IIf(IsDBNull(Datos.Rows(vIndice)("KOPRAL")), "", Datos.Rows(vIndice)("KOPRAL"))
        ' The loaded key is kept apart from the editable one, so Guardar's WHERE clause still
        ' finds this row after the KOPRAL property is changed.
        If Datos.Columns.Contains("KOPRAL") Then lcl_KOPRALOriginal = lcl_KOPRAL
        If Datos.Columns.Contains("KOPR") Then lcl_KOPR = IIf(IsDBNull(Datos.Rows(vIndice)("KOPR")), "", Datos.Rows(vIndice)("KOPR"))
        If Datos.Columns.Contains("NOKOPRAL") Then lcl_NOKOPRAL = IIf(IsDBNull(Datos.Rows(vIndice)("NOKOPRAL")), "", Datos.Rows(vIndice)("NOKOPRAL"))
        If Datos.Columns.Contains("KOEN") Then lcl_KOEN = IIf(IsDBNull(Datos.Rows(vIndice)("KOEN")), "", Datos.Rows(vIndice)("KOEN"))
        If Datos.Columns.Contains("NMARCA") Then lcl_NMARCA = IIf(IsDBNull(Datos.Rows(vIndice)("NMARCA")), "", Datos.Rows(vIndice)("NMARCA"))
        If Datos.Columns.Contains("CANTMINCOM") Then lcl_CANTMINCOM = IIf(IsDBNull(Datos.Rows(vIndice)("CANTMINCOM")), 0, Datos.Rows(vIndice)("CANTMINCOM"))
        If Datos.Columns.Contains("MULTDECOM") Then lcl_MULTDECOM = IIf(IsDBNull(Datos.Rows(vIndice)("MULTDECOM")), 0, Datos.Rows(vIndice)("MULTDECOM"))
        If Datos.Columns.Contains("KOPRAL2") Then lcl_KOPRAL2 = IIf(IsDBNull(Datos.Rows(vIndice)("KOPRAL2")), "", Datos.Rows(vIndice)("KOPRAL2"))
        If Datos.Columns.Contains("KOPRAL3") Then lcl_KOPRAL3 = IIf(IsDBNull(Datos.Rows(vIndice)("KOPRAL3")), "", Datos.Rows(vIndice)("KOPRAL3"))
        If Datos.Columns.Contains("KOPRAL4") Then lcl_KOPRAL4 = IIf(IsDBNull(Datos.Rows(vIndice)("KOPRAL4")), "", Datos.Rows(vIndice)("KOPRAL4"))
        If Datos.Columns.Contains("KOPRAL5") Then lcl_KOPRAL5 = IIf(IsDBNull(Datos.Rows(vIndice)("KOPRAL5")), "", Datos.Rows(vIndice)("KOPRAL5"))
        If Datos.Columns.Contains("AUX01") Then lcl_AUX01 = IIf(IsDBNull(Datos.Rows(vIndice)("AUX01")), "", Datos.Rows(vIndice)("AUX01"))
        If Datos.Columns.Contains("AUX02") Then lcl_AUX02 = IIf(IsDBNull(Datos.Rows(vIndice)("AUX02")), "", Datos.Rows(vIndice)("AUX02"))
        If Datos.Columns.Contains("AUX03") Then lcl_AUX03 = IIf(IsDBNull(Datos.Rows(vIndice)("AUX03")), "", Datos.Rows(vIndice)("AUX03"))
        If Datos.Columns.Contains("AUX04") Then lcl_AUX04 = IIf(IsDBNull(Datos.Rows(vIndice)("AUX04")), "", Datos.Rows(vIndice)("AUX04"))
        If Datos.Columns.Contains("AUX05") Then lcl_AUX05 = IIf(IsDBNull(Datos.Rows(vIndice)("AUX05")), "", Datos.Rows(vIndice)("AUX05"))
        If Datos.Columns.Contains("AUX06") Then lcl_AUX06 = IIf(IsDBNull(Datos.Rows(vIndice)("AUX06")), "", Datos.Rows(vIndice)("AUX06"))
        If Datos.Columns.Contains("CONMULTI") Then lcl_CONMULTI = Datos.Rows(vIndice)("CONMULTI")
        If Datos.Columns.Contains("UNIMULTI") Then lcl_UNIMULTI = IIf(IsDBNull(Datos.Rows(vIndice)("UNIMULTI")), 0, Datos.Rows(vIndice)("UNIMULTI"))
        If Datos.Columns.Contains("MULTIPLO") Then lcl_MULTIPLO = IIf(IsDBNull(Datos.Rows(vIndice)("MULTIPLO")), 0, Datos.Rows(vIndice)("MULTIPLO"))
        If Datos.Columns.Contains("TXTMULTI") Then lcl_TXTMULTI = IIf(IsDBNull(Datos.Rows(vIndice)("TXTMULTI")), "", Datos.Rows(vIndice)("TXTMULTI"))

    End Sub

    Public Sub MoveNext()
        ' At the last row this only sets EOF and stays put without reloading. With 3 rows at index
        ' 2, EOF becomes True and the index stays 2. From index -1 it moves to row 0.
        If lcl_Indice >= (Datos.Rows.Count - 1) Then
            lcl_BOF = False
            lcl_EOF = True
        Else
            lcl_BOF = False
            lcl_EOF = False
            lcl_Indice = lcl_Indice + 1
            CargaDatos(lcl_Indice)
        End If
    End Sub

    Public Sub MovePrevious()
        ' At index 0 or -1 this sets BOF and does not move.
        If lcl_Indice <= 0 Then
            lcl_BOF = True
            lcl_EOF = False
        Else
            lcl_EOF = False
            lcl_BOF = False
            lcl_Indice = lcl_Indice - 1
            CargaDatos(lcl_Indice)
        End If
    End Sub

    Public Sub MoveLast()
        ' On an empty table both flags are raised and lcl_Indice keeps whatever value it had.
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
    ''' Text fields become "" rather than Nothing, and numbers become 0. Only lcl_KOPRALOriginal
    ''' becomes Nothing, which makes Guardar fall back to the current KOPRAL as its key.
    ''' </summary>
    Private Sub LimpiaDatos()
        lcl_KOPRAL = ""
        lcl_KOPRALOriginal = Nothing
        lcl_KOPR = ""
        lcl_NOKOPRAL = ""
        lcl_KOEN = ""
        lcl_NMARCA = ""
        lcl_CANTMINCOM = 0.0
        lcl_MULTDECOM = 0.0
        lcl_KOPRAL2 = ""
        lcl_KOPRAL3 = ""
        lcl_KOPRAL4 = ""
        lcl_KOPRAL5 = ""
        lcl_AUX01 = ""
        lcl_AUX02 = ""
        lcl_AUX03 = ""
        lcl_AUX04 = ""
        lcl_AUX05 = ""
        lcl_AUX06 = ""
        lcl_CONMULTI = False
        lcl_UNIMULTI = 0
        lcl_MULTIPLO = 0.0
        lcl_TXTMULTI = ""
    End Sub

    ''' <summary>
    ''' These setters change only the in-memory fields. Nothing reaches Datos or the database until
    ''' Agregar or Guardar runs, and Cancelar or any navigation overwrites unsaved values.
    ''' </summary>
    Public Property KOPRAL() As String
        Get
            Return lcl_KOPRAL
        End Get
        Set(ByVal vValue As String)
            lcl_KOPRAL = vValue
        End Set
    End Property
    Public Property KOPR() As String
        Get
            Return lcl_KOPR
        End Get
        Set(ByVal vValue As String)
            lcl_KOPR = vValue
        End Set
    End Property
    Public Property NOKOPRAL() As String
        Get
            Return lcl_NOKOPRAL
        End Get
        Set(ByVal vValue As String)
            lcl_NOKOPRAL = vValue
        End Set
    End Property
    Public Property KOEN() As String
        Get
            Return lcl_KOEN
        End Get
        Set(ByVal vValue As String)
            lcl_KOEN = vValue
        End Set
    End Property
    Public Property NMARCA() As String
        Get
            Return lcl_NMARCA
        End Get
        Set(ByVal vValue As String)
            lcl_NMARCA = vValue
        End Set
    End Property
    Public Property CANTMINCOM() As Double
        Get
            Return lcl_CANTMINCOM
        End Get
        Set(ByVal vValue As Double)
            lcl_CANTMINCOM = vValue
        End Set
    End Property
    Public Property MULTDECOM() As Double
        Get
            Return lcl_MULTDECOM
        End Get
        Set(ByVal vValue As Double)
            lcl_MULTDECOM = vValue
        End Set
    End Property
    Public Property KOPRAL2() As String
        Get
            Return lcl_KOPRAL2
        End Get
        Set(ByVal vValue As String)
            lcl_KOPRAL2 = vValue
        End Set
    End Property
    Public Property KOPRAL3() As String
        Get
            Return lcl_KOPRAL3
        End Get
        Set(ByVal vValue As String)
            lcl_KOPRAL3 = vValue
        End Set
    End Property
    Public Property KOPRAL4() As String
        Get
            Return lcl_KOPRAL4
        End Get
        Set(ByVal vValue As String)
            lcl_KOPRAL4 = vValue
        End Set
    End Property
    Public Property KOPRAL5() As String
        Get
            Return lcl_KOPRAL5
        End Get
        Set(ByVal vValue As String)
            lcl_KOPRAL5 = vValue
        End Set
    End Property
    Public Property AUX01() As String
        Get
            Return lcl_AUX01
        End Get
        Set(ByVal vValue As String)
            lcl_AUX01 = vValue
        End Set
    End Property
    Public Property AUX02() As String
        Get
            Return lcl_AUX02
        End Get
        Set(ByVal vValue As String)
            lcl_AUX02 = vValue
        End Set
    End Property
    Public Property AUX03() As String
        Get
            Return lcl_AUX03
        End Get
        Set(ByVal vValue As String)
            lcl_AUX03 = vValue
        End Set
    End Property
    Public Property AUX04() As String
        Get
            Return lcl_AUX04
        End Get
        Set(ByVal vValue As String)
            lcl_AUX04 = vValue
        End Set
    End Property
    Public Property AUX05() As String
        Get
            Return lcl_AUX05
        End Get
        Set(ByVal vValue As String)
            lcl_AUX05 = vValue
        End Set
    End Property
    Public Property AUX06() As String
        Get
            Return lcl_AUX06
        End Get
        Set(ByVal vValue As String)
            lcl_AUX06 = vValue
        End Set
    End Property
    Public Property CONMULTI() As Boolean
        Get
            Return lcl_CONMULTI
        End Get
        Set(ByVal vValue As Boolean)
            lcl_CONMULTI = vValue
        End Set
    End Property
    Public Property UNIMULTI() As Integer
        Get
            Return lcl_UNIMULTI
        End Get
        Set(ByVal vValue As Integer)
            lcl_UNIMULTI = vValue
        End Set
    End Property
    Public Property MULTIPLO() As Double
        Get
            Return lcl_MULTIPLO
        End Get
        Set(ByVal vValue As Double)
            lcl_MULTIPLO = vValue
        End Set
    End Property
    Public Property TXTMULTI() As String
        Get
            Return lcl_TXTMULTI
        End Get
        Set(ByVal vValue As String)
            lcl_TXTMULTI = vValue
        End Set
    End Property

    ''' <summary>
    ''' This is the count stored by RecargaDatosTabla or CuentaRegistros, not a live count. Use
    ''' Count for the live value.
    ''' </summary>
    Public ReadOnly Property CantidadRegistros() As Int32
        Get
            Return lcl_CantidadRegistros
        End Get
    End Property

    Public Property ConnectionString() As String
        Get
            Return lcl_ConnectionString
        End Get
        Set(ByVal vNewValue As String)
            lcl_ConnectionString = vNewValue
            ' The OLE DB builder accepts any key=value pairs. Provider and DataSource come back
            ' empty when the string lacks those keys. The fields are updated before oCon, so if
            ' oCon rejects the string, the fields still hold the new values.
            Dim csb As New OleDbConnectionStringBuilder(vNewValue)
            lcl_ProveedorDeDatos = csb.Provider
            lcl_DireccionDatos = csb.DataSource
            oCon.ConnectionString = vNewValue
        End Set
    End Property

    Public ReadOnly Property Tabla() As String
        Get
            Return lcl_Tabla
        End Get
    End Property

    Public Property ProveedorDeDatos() As String
        Get
            Return lcl_ProveedorDeDatos
        End Get
        Set(ByVal vNewValue As String)
            lcl_ProveedorDeDatos = vNewValue
            ' As in DireccionDatos, the connection string is rebuilt from the data source address
            ' alone. The new provider value is kept only in its field and is not written into the
            ' string.
            Dim csb As New SqlConnectionStringBuilder
            csb.DataSource = lcl_DireccionDatos
            lcl_ConnectionString = csb.ConnectionString
            oCon.ConnectionString = lcl_ConnectionString
        End Set
    End Property

    Public Property DireccionDatos() As String
        Get
            Return lcl_DireccionDatos
        End Get
        Set(ByVal vNewValue As String)
            lcl_DireccionDatos = vNewValue
            ' The whole connection string is replaced by Data Source alone, and earlier keys are
            ' dropped. The provider stays in its field: SqlConnection takes no Provider key.
            Dim csb As New SqlConnectionStringBuilder
            csb.DataSource = lcl_DireccionDatos
            lcl_ConnectionString = csb.ConnectionString
            oCon.ConnectionString = lcl_ConnectionString
        End Set
    End Property

    ''' <summary>
    ''' EjecutaQry and RecargaDatosTabla append this text once to the connection string and then
    ''' clear it. It is joined verbatim, so it needs its own leading separator unless the string
    ''' already ends in ';'.
    ''' </summary>
    Public Property ParametrosConexion() As String
        Get
            Return lcl_ParametrosConexion
        End Get
        Set(ByVal vNewValue As String)
            lcl_ParametrosConexion = vNewValue
        End Set
    End Property

    Public Function Buscar(ByVal sValorClave As String) As Integer
        Dim cResults As Integer
        Dim aDatosBusqueda() As DataRow
        ' Single quotes are doubled for the DataTable expression, so O'Neil becomes 'O''Neil'. The
        ' first match becomes the current row, and the return value is the number of matches. With
        ' no match, the index and fields are left as they were.
        aDatosBusqueda = Datos.Select("KOPRAL = '" & Replace(sValorClave, "'", "''") & "'")
        cResults = aDatosBusqueda.Count
        If cResults > 0 Then
            ' Resultados positivos, actualiza el apuntador del indice
            lcl_Indice = Datos.Rows.IndexOf(aDatosBusqueda(0))
            CargaDatos(lcl_Indice)
        End If
        Return cResults
    End Function

    Public Function Buscar(ByVal sValorClave As String, _
            ByVal sCampo As String) As Integer
        Dim cResults As Integer
        Dim aDatosBusqueda() As DataRow
        ' The field name is wrapped in brackets so names with spaces or reserved words still
        ' parse. The value is compared as text.
        aDatosBusqueda = Datos.Select("[" & sCampo & "] = '" & Replace(sValorClave, "'", "''") & "'")
        cResults = aDatosBusqueda.Count
        If cResults > 0 Then
            ' Resultados positivos, actualiza el apuntador del indice
            lcl_Indice = Datos.Rows.IndexOf(aDatosBusqueda(0))
            CargaDatos(lcl_Indice)
        End If
        Return cResults
    End Function

    Public Function Buscar(ByVal iValorClave As Integer, _
            ByVal sCampo As String) As Integer
        Dim cResults As Integer
        Dim aDatosBusqueda() As DataRow
        ' The integer is placed in the expression unquoted, so it matches numeric columns.
        aDatosBusqueda = Datos.Select("[" & sCampo & "] = " & iValorClave)
        cResults = aDatosBusqueda.Count
        If cResults > 0 Then
            ' Resultados positivos, actualiza el apuntador del indice
            lcl_Indice = Datos.Rows.IndexOf(aDatosBusqueda(0))
            CargaDatos(lcl_Indice)
        End If
        Return cResults
    End Function


    Public Function Buscar(ByVal lValorClave As Long, _
           ByVal sCampo As String) As Integer
        Dim cResults As Integer
        Dim aDatosBusqueda() As DataRow
        ' Same as the Integer overload, for Long values.
        aDatosBusqueda = Datos.Select("[" & sCampo & "] = " & lValorClave)
        cResults = aDatosBusqueda.Count
        If cResults > 0 Then
            ' Resultados positivos, actualiza el apuntador del indice
            lcl_Indice = Datos.Rows.IndexOf(aDatosBusqueda(0))
            CargaDatos(lcl_Indice)
        End If
        Return cResults
    End Function

    Public Function Buscar(ByVal dValorClave As Double, _
           ByVal sCampo As String) As Integer
        Dim cResults As Integer
        Dim aDatosBusqueda() As DataRow
        ' The value goes through CorrigeDecimal because DataTable expressions need a dot as the
        ' decimal separator. Under a comma culture, 2.5 first becomes "2,5" and then "2.5".
        aDatosBusqueda = Datos.Select("[" & sCampo & "] = " & CorrigeDecimal(dValorClave))
        cResults = aDatosBusqueda.Count
        If cResults > 0 Then
            ' Resultados positivos, actualiza el apuntador del indice
            lcl_Indice = Datos.Rows.IndexOf(aDatosBusqueda(0))
            CargaDatos(lcl_Indice)
        End If
        Return cResults
    End Function

    Private Function NuevoIndice() As Integer
        Dim iNuevoIndice As Integer = 0
        If Datos.Rows.Count = 0 Then
            iNuevoIndice = 0
        Else
            ' Adds 1 to the first column of the last row, read as a number, and returns 0 when
            ' Datos is empty. With 41 in that cell the result is 42. A value that cannot convert
            ' to a number throws.
            iNuevoIndice = Datos.Rows(Datos.Rows.Count - 1).Item(0) + 1
        End If
        Return iNuevoIndice
    End Function

    Private Sub AsignaParametros(ByVal oComando As SqlClient.SqlCommand)
        ' Asigna los valores de los campos a los parámetros del comando
        With oComando.Parameters
            .AddWithValue("@KOPRAL", If(lcl_KOPRAL, ""))
            .AddWithValue("@KOPR", If(lcl_KOPR, ""))
            .AddWithValue("@NOKOPRAL", If(lcl_NOKOPRAL, ""))
            .AddWithValue("@KOEN", If(lcl_KOEN, ""))
            .AddWithValue("@NMARCA", If(lcl_NMARCA, ""))
            .AddWithValue("@CANTMINCOM", lcl_CANTMINCOM)
            .AddWithValue("@MULTDECOM", lcl_MULTDECOM)
            .AddWithValue("@KOPRAL2", If(lcl_KOPRAL2, ""))
            .AddWithValue("@KOPRAL3", If(lcl_KOPRAL3, ""))
            .AddWithValue("@KOPRAL4", If(lcl_KOPRAL4, ""))
            .AddWithValue("@KOPRAL5", If(lcl_KOPRAL5, ""))
            .AddWithValue("@AUX01", If(lcl_AUX01, ""))
            .AddWithValue("@AUX02", If(lcl_AUX02, ""))
            .AddWithValue("@AUX03", If(lcl_AUX03, ""))
            .AddWithValue("@AUX04", If(lcl_AUX04, ""))
            .AddWithValue("@AUX05", If(lcl_AUX05, ""))
            .AddWithValue("@AUX06", If(lcl_AUX06, ""))
            .AddWithValue("@CONMULTI", lcl_CONMULTI)
            .AddWithValue("@UNIMULTI", lcl_UNIMULTI)
            .AddWithValue("@MULTIPLO", lcl_MULTIPLO)
            .AddWithValue("@TXTMULTI", If(lcl_TXTMULTI, ""))
        End With
    End Sub

    Public Function Agregar() As Integer
        ' oCon must be closed on entry, because Open throws on an open connection. The adapter
        ' only holds the command, which runs directly with ExecuteNonQuery.
        oCon.Open()
        ' Agrega un nuevo registro
        Dim Insertador As New SqlClient.SqlDataAdapter("", oCon)
        With Insertador
            .InsertCommand = New SqlClient.SqlCommand( _
                "INSERT INTO TABCODAL (" & _
                "KOPRAL,KOPR,NOKOPRAL,KOEN,NMARCA,CANTMINCOM,MULTDECOM,KOPRAL2," & _
                "KOPRAL3,KOPRAL4,KOPRAL5,AUX01,AUX02,AUX03,AUX04,AUX05,AUX06,CONMULTI,UNIMULTI,MULTIPLO,TXTMULTI" & _
                ")VALUES(" & _
                "@KOPRAL,@KOPR,@NOKOPRAL,@KOEN,@NMARCA,@CANTMINCOM,@MULTDECOM,@KOPRAL2," & _
                "@KOPRAL3,@KOPRAL4,@KOPRAL5,@AUX01,@AUX02,@AUX03,@AUX04,@AUX05,@AUX06,@CONMULTI,@UNIMULTI,@MULTIPLO,@TXTMULTI" & _
                ")", oCon)
            AsignaParametros(.InsertCommand)
        End With
        Dim iRetorno As Integer
        Try
            ' A failure shows its message and returns 0, and the local table is left as it was.
            iRetorno = Insertador.InsertCommand.ExecuteNonQuery()
        Catch e As Exception
            MsgBox(e.Message)
            iRetorno = 0
        End Try
        Insertador.Dispose()
        oCon.Close()
        If iRetorno = 0 Then Return iRetorno
        ' A NewRow on a table that was never filled would have no columns to assign, so an empty
        ' Datos is reloaded from the database instead. MoveFirst then loads row 0, which is the
        ' new row only if the table held nothing else.
        If Datos.Rows.Count = 0 Then
            RecargaDatosTabla()
            MoveFirst()
        Else
            ' Carga manualmente los datos para evitar una nueva conexión para extraer los mismos datos tipeados
            Dim nReg As DataRow = Datos.NewRow
            nReg.BeginEdit()
            nReg.Item("KOPRAL") = lcl_KOPRAL
            nReg.Item("KOPR") = lcl_KOPR
            nReg.Item("NOKOPRAL") = lcl_NOKOPRAL
            nReg.Item("KOEN") = lcl_KOEN
            nReg.Item("NMARCA") = lcl_NMARCA
            nReg.Item("CANTMINCOM") = lcl_CANTMINCOM
            nReg.Item("MULTDECOM") = lcl_MULTDECOM
            nReg.Item("KOPRAL2") = lcl_KOPRAL2
            nReg.Item("KOPRAL3") = lcl_KOPRAL3
            nReg.Item("KOPRAL4") = lcl_KOPRAL4
            nReg.Item("KOPRAL5") = lcl_KOPRAL5
            nReg.Item("AUX01") = lcl_AUX01
            nReg.Item("AUX02") = lcl_AUX02
            nReg.Item("AUX03") = lcl_AUX03
            nReg.Item("AUX04") = lcl_AUX04
            nReg.Item("AUX05") = lcl_AUX05
            nReg.Item("AUX06") = lcl_AUX06
            nReg.Item("CONMULTI") = lcl_CONMULTI
            nReg.Item("UNIMULTI") = lcl_UNIMULTI
            nReg.Item("MULTIPLO") = lcl_MULTIPLO
            nReg.Item("TXTMULTI") = lcl_TXTMULTI
            nReg.EndEdit()
            Datos.Rows.Add(nReg)
            ' From here on, a Guardar call targets the row just inserted, found by its new key.
            lcl_KOPRALOriginal = lcl_KOPRAL
            lcl_Nuevo = False
        End If
        Return iRetorno
    End Function

    Public Function Guardar() As Integer
        ' Actualiza el registro actual a BD
        Dim aDatosBusqueda() As DataRow
        ' The loaded key is used unless it is Nothing, as after NuevoRegistro or with no row
        ' loaded. For example, a row loaded as "A" and then edited to "B" gives WHERE KOPRAL = 'A'
        ' and SET KOPRAL = 'B'.
        Dim sClave As String = If(lcl_KOPRALOriginal, lcl_KOPRAL)
        oCon.Open()
        Dim Actualizador As New SqlClient.SqlDataAdapter("", oCon)
        With Actualizador
            ' The row is found by its key as it was loaded (or, with no row loaded, by the field),
            ' so a new key in the field changes this row's KOPRAL and leaves the other rows alone.
            .UpdateCommand = New SqlClient.SqlCommand( _
                "UPDATE TABCODAL SET " & _
                "TABCODAL.KOPRAL = @KOPRAL, " & _
                "TABCODAL.KOPR = @KOPR, " & _
                "TABCODAL.NOKOPRAL = @NOKOPRAL, " & _
                "TABCODAL.KOEN = @KOEN, " & _
                "TABCODAL.NMARCA = @NMARCA, " & _
                "TABCODAL.CANTMINCOM = @CANTMINCOM, " & _
                "TABCODAL.MULTDECOM = @MULTDECOM, " & _
                "TABCODAL.KOPRAL2 = @KOPRAL2, " & _
                "TABCODAL.KOPRAL3 = @KOPRAL3, " & _
                "TABCODAL.KOPRAL4 = @KOPRAL4, " & _
                "TABCODAL.KOPRAL5 = @KOPRAL5, " & _
                "TABCODAL.AUX01 = @AUX01, " & _
                "TABCODAL.AUX02 = @AUX02, " & _
                "TABCODAL.AUX03 = @AUX03, " & _
                "TABCODAL.AUX04 = @AUX04, " & _
                "TABCODAL.AUX05 = @AUX05, " & _
                "TABCODAL.AUX06 = @AUX06, " & _
                "TABCODAL.CONMULTI = @CONMULTI, " & _
                "TABCODAL.UNIMULTI = @UNIMULTI, " & _
                "TABCODAL.MULTIPLO = @MULTIPLO, " & _
                "TABCODAL.TXTMULTI = @TXTMULTI " & _
                "WHERE TABCODAL.KOPRAL = @KOPRALOriginal", oCon)
            AsignaParametros(.UpdateCommand)
            .UpdateCommand.Parameters.AddWithValue("@KOPRALOriginal", If(sClave, ""))
        End With
        Dim iRetorno As Integer
        Try
            ' The result counts every database row that matched the key, so it can exceed 1 if the
            ' key is repeated in the table.
            iRetorno = Actualizador.UpdateCommand.ExecuteNonQuery()
        Catch e As Exception
            MsgBox(e.Message)
            iRetorno = 0
        End Try
        Actualizador.Dispose()
        oCon.Close()
        ' Un UPDATE fallido, o una llave que Datos no tiene, deja Datos como estaba
        If iRetorno = 0 Then Return iRetorno
        ' The original key now follows the new value, so the next Guardar finds the renamed row.
        lcl_KOPRALOriginal = lcl_KOPRAL
        ' Actualiza los datos en el objeto
        aDatosBusqueda = Datos.Select("KOPRAL = '" & Replace(sClave, "'", "''") & "'")
        If aDatosBusqueda.Count = 0 Then Return iRetorno
        aDatosBusqueda(0).BeginEdit()
        aDatosBusqueda(0)("KOPRAL") = lcl_KOPRAL
        aDatosBusqueda(0)("KOPR") = lcl_KOPR
        aDatosBusqueda(0)("NOKOPRAL") = lcl_NOKOPRAL
        aDatosBusqueda(0)("KOEN") = lcl_KOEN
        aDatosBusqueda(0)("NMARCA") = lcl_NMARCA
        aDatosBusqueda(0)("CANTMINCOM") = lcl_CANTMINCOM
        aDatosBusqueda(0)("MULTDECOM") = lcl_MULTDECOM
        aDatosBusqueda(0)("KOPRAL2") = lcl_KOPRAL2
        aDatosBusqueda(0)("KOPRAL3") = lcl_KOPRAL3
        aDatosBusqueda(0)("KOPRAL4") = lcl_KOPRAL4
        aDatosBusqueda(0)("KOPRAL5") = lcl_KOPRAL5
        aDatosBusqueda(0)("AUX01") = lcl_AUX01
        aDatosBusqueda(0)("AUX02") = lcl_AUX02
        aDatosBusqueda(0)("AUX03") = lcl_AUX03
        aDatosBusqueda(0)("AUX04") = lcl_AUX04
        aDatosBusqueda(0)("AUX05") = lcl_AUX05
        aDatosBusqueda(0)("AUX06") = lcl_AUX06
        aDatosBusqueda(0)("CONMULTI") = lcl_CONMULTI
        aDatosBusqueda(0)("UNIMULTI") = lcl_UNIMULTI
        aDatosBusqueda(0)("MULTIPLO") = lcl_MULTIPLO
        aDatosBusqueda(0)("TXTMULTI") = lcl_TXTMULTI
        aDatosBusqueda(0).EndEdit()
        ' Marks the local row as unchanged, so Datos shows no pending edit for a row the database
        ' already holds.
        aDatosBusqueda(0).AcceptChanges()
        Return iRetorno
    End Function

    ''' <summary>
    ''' The delete targets the current KOPRAL field, not the key as it was loaded, so an edited key
    ''' deletes the row that has the new value.
    ''' </summary>
    Public Function Eliminar() As Integer
        oCon.Open()
        Dim aDatosBusqueda() As DataRow
        ' Borra el registro actual de la BD
        Dim Borrador As New SqlClient.SqlDataAdapter("", oCon)
        Borrador.DeleteCommand = New SqlClient.SqlCommand( _
                "DELETE FROM TABCODAL WHERE KOPRAL = @KOPRAL" _
                , oCon)
        Borrador.DeleteCommand.Parameters.AddWithValue("@KOPRAL", If(lcl_KOPRAL, ""))
        Dim iRetorno As Integer
        Try
            iRetorno = Borrador.DeleteCommand.ExecuteNonQuery()
        Catch e As Exception
            MsgBox(e.Message)
            iRetorno = 0
        End Try
        ' actualiza el registro local borrando el registro actual del DataTable, si el DELETE lo borró
        aDatosBusqueda = Datos.Select("KOPRAL = '" & Replace(lcl_KOPRAL, "'", "''") & "'")
        ' Only the first matching local row is removed, even if the DELETE removed more. The index
        ' is not adjusted, and the fields keep the deleted row's values until the next navigation.
        If iRetorno > 0 AndAlso aDatosBusqueda.Count > 0 Then Datos.Rows.Remove(aDatosBusqueda(0))
        ' Libera la memoria asignada y cierra conexión
        Borrador.Dispose()
        oCon.Close()
        Return iRetorno
    End Function

    ''' <summary>
    ''' Chooses the action from the first six characters, lowercased. Leading spaces or any other
    ''' verb match no case, so nothing runs and 0 is returned. For example, "  select" reads as "
    ''' sele".
    ''' </summary>
    Public Function EjecutaQry(ByVal StringQry As String) As Integer
        Dim iResultado As Integer = 0
        ' Connection parameters are appended only once, and the field is cleared so a later call
        ' does not add them again.
        If lcl_ParametrosConexion <> "" Then
            lcl_ConnectionString += lcl_ParametrosConexion
            lcl_ParametrosConexion = ""
            oCon.ConnectionString = lcl_ConnectionString
        End If
        oCon.Open()
        Dim Adaptador As New SqlClient.SqlDataAdapter("", oCon)
        ' Only the select branch uses these parameters. The insert, update and delete branches
        ' build new commands that carry none of them. They are released again at the end, since
        ' SqlClient lets a parameter sit in one collection at a time.
        For Each vParametro As SqlClient.SqlParameter In lcl_Parametros
            ' The adapter built with "" already has a SelectCommand, so adding parameters here is
            ' valid even on the branches that do not select.
            Adaptador.SelectCommand.Parameters.Add(vParametro)
        Next
        Select Case LCase(Left(StringQry, 6))
            Case "select"
                Adaptador.SelectCommand.CommandText = StringQry
                ' Clearing rows keeps the columns, and Fill adds any columns the query brings that
                ' Datos lacks. If the query fails, Datos stays empty. The index and stored count
                ' are not touched, so the caller should follow with MoveFirst or CuentaRegistros.
                Datos.Rows.Clear()
                Try
                    iResultado = Adaptador.Fill(Datos)
                Catch e As Exception
                    MsgBox(e.Message)
                End Try
            Case "insert"
                Adaptador.InsertCommand = New SqlClient.SqlCommand(StringQry, oCon)
                Try
                    ' The text runs exactly as given and no parameters are attached, so any values
                    ' must already be inside the string.
                    iResultado = Adaptador.InsertCommand.ExecuteNonQuery()
                Catch e As Exception
                    MsgBox(e.Message)
                End Try
            Case "update"
                Adaptador.UpdateCommand = New SqlClient.SqlCommand(StringQry, oCon)
                Try
                    iResultado = Adaptador.UpdateCommand.ExecuteNonQuery()
                Catch e As Exception
                    MsgBox(e.Message)
                End Try
            Case "delete"
                Adaptador.DeleteCommand = New SqlClient.SqlCommand(StringQry, oCon)
                Try
                    iResultado = Adaptador.DeleteCommand.ExecuteNonQuery()
                Catch e As Exception
                    MsgBox(e.Message)
                End Try
        End Select
        Adaptador.SelectCommand.Parameters.Clear()
        Adaptador.Dispose()
        oCon.Close()
        Return iResultado
    End Function

    Public Sub New()
        ' The OLE DB style string built here is used only when the default connection string is
        ' empty. Otherwise the builder is discarded and oCon gets the default.
        Dim csb As New OleDbConnectionStringBuilder
        csb.DataSource = lcl_DireccionDatos
        csb.Provider = lcl_ProveedorDeDatos
        If lcl_ConnectionString = "" Then lcl_ConnectionString = csb.ConnectionString
        oCon.ConnectionString = lcl_ConnectionString
    End Sub

    Public Sub RecargaDatosTabla()
        If lcl_ParametrosConexion <> "" Then
            lcl_ConnectionString += lcl_ParametrosConexion
            lcl_ParametrosConexion = ""
            oCon.ConnectionString = lcl_ConnectionString
        End If
        ' Fill opens and closes oCon on its own when it is closed, and any exception from it
        ' reaches the caller uncaught.
        Dim Adaptador As New SqlClient.SqlDataAdapter("SELECT * FROM TABCODAL", oCon)
        ' Clear removes the rows but keeps the columns, so Agregar's manual row keeps working
        ' after a reload.
        Datos.Clear()
        lcl_CantidadRegistros = Adaptador.Fill(Datos)
        Adaptador.Dispose()
        oCon.Close()
        ' The index moves to the first row, but CargaDatos is not called and BOF and EOF are left
        ' alone. The fields keep their previous values until a Move or an Indice assignment.
        If Datos.Rows.Count > 0 Then
            lcl_Indice = 0
        Else
            lcl_Indice = -1
        End If
    End Sub

    Public Sub CuentaRegistros()
        ' Brings CantidadRegistros back in line with Datos after local adds or deletes, which the
        ' Indice setter relies on.
        lcl_CantidadRegistros = Datos.Rows.Count
    End Sub

    ''' <summary>
    ''' Replaces every occurrence of the culture's decimal separator with a dot and leaves group
    ''' separators as they are. Under a comma culture, "1,5" becomes "1.5".
    ''' </summary>
    Private Function CorrigeDecimal(ByVal vOriginal As String) As String
        ' Corrige El Decimal a punto
        Dim CorregidoCadena As String = "", cultDec As String
        cultDec = My.Application.Culture.NumberFormat.NumberDecimalSeparator
        If cultDec <> "." Then
            CorregidoCadena = Replace(vOriginal, cultDec, ".")
        Else
            CorregidoCadena = vOriginal
        End If
        Return CorregidoCadena
    End Function

    Private Function CorrigeDecimal(ByVal vOriginal As Single) As String
        ' Corrige El Decimal a punto
        Dim CorregidoCadena As String = "", cultDec As String
        cultDec = My.Application.Culture.NumberFormat.NumberDecimalSeparator
        If cultDec <> "." Then
            ' The Single is turned into text in the current culture's format first, so the
            ' separator it contains is the one being replaced.
            CorregidoCadena = vOriginal
            CorregidoCadena = Replace(CorregidoCadena, cultDec, ".")
        Else
            CorregidoCadena = vOriginal
        End If
        Return CorregidoCadena
    End Function

    Private Function CorrigeDecimal(ByVal vOriginal As Double) As String
        ' Corrige El Decimal a punto
        Dim CorregidoCadena As String = "", cultDec As String
        cultDec = My.Application.Culture.NumberFormat.NumberDecimalSeparator
        If cultDec <> "." Then
            ' With a comma culture, 1234.5 converts to "1234,5" and then comes back as "1234.5".
            CorregidoCadena = vOriginal
            CorregidoCadena = Replace(CorregidoCadena, cultDec, ".")
        Else
            CorregidoCadena = vOriginal
        End If
        Return CorregidoCadena
    End Function
End Class
