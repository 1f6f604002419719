' Stand-in for SQL Server, which can't be had on this machine; it is not part of DescarOC.
' It speaks the part of SQL Server's wire protocol (TDS 7.4) that Mono's SqlClient uses:
' PRELOGIN (answered with "encryption not supported", so no TLS starts), LOGIN7 (credentials
' are not checked), SQL batches and sp_executesql RPC calls. Each statement goes to MariaDB as the
' program wrote it, through MySqlConnector, with the RPC parameters under the same names, and
' MariaDB does the SQL work. A statement that MariaDB refuses is answered with an ERROR token.
' Usage: ServidorSql <port on 127.0.0.1> <MySqlConnector connection string of the MariaDB database>
Module ServidorSql
    Private sMariaDb As String
    ' SQL_Latin1_General_CP1_CI_AS, the collation given to SqlClient and to string columns.
    Private ReadOnly aColacion As Byte() = {9, 4, &HD0, 0, &H34}
    Private Const sNombreServidor As String = "ServidorSql"

    Sub Main(args As String())
        sMariaDb = args(1)
        Dim oEscucha As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        oEscucha.Start()
        Console.WriteLine("ServidorSql escuchando en 127.0.0.1:" & args(0))
        Do
            Dim oCliente As TcpClient = oEscucha.AcceptTcpClient()
            Dim oHilo As New Threading.Thread(Sub() Atender(oCliente))
            oHilo.IsBackground = True
            oHilo.Start()
        Loop
    End Sub

    ''' <summary>
    ''' One connection of the client, with a MariaDB connection of its own. Each request message
    ''' gets one response message.
    ''' </summary>
    Private Sub Atender(oCliente As TcpClient)
        Try
            Using oMaria As New MySqlConnection(sMariaDb)
                Dim s As NetworkStream = oCliente.GetStream()
                Dim iTipo As Integer
                Dim aDatos As Byte() = LeerMensaje(s, iTipo)
                While aDatos IsNot Nothing
                    Dim oRespuesta As New MemoryStream
                    Dim w As New BinaryWriter(oRespuesta)
                    Select Case iTipo
                        Case &H12 ' PRELOGIN: VERSION, ENCRYPTION (2 = not supported), INSTOPT, MARS
                            w.Write(New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF,
                                                15, 0, 7, 208, 0, 0, 2, 0, 0})
                        Case &H10 ' LOGIN7
                            oMaria.Open()
                            Login(w)
                        Case &H1 ' SQL batch, after its ALL_HEADERS
                            Dim iCabeceras As Integer = BitConverter.ToInt32(aDatos, 0)
                            Ejecutar(oMaria, w, Encoding.Unicode.GetString(aDatos, iCabeceras, aDatos.Length - iCabeceras), Nothing, &HFD)
                        Case &H3 ' RPC
                            Rpc(oMaria, w, aDatos)
                        Case &H6 ' attention
                            Done(w, &HFD, &H20, 0, 0)
                    End Select
                    Enviar(s, oRespuesta.ToArray())
                    aDatos = LeerMensaje(s, iTipo)
                End While
            End Using
            oCliente.Close()
        Catch ex As Exception
            Console.WriteLine("ServidorSql: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the packets of one message and returns their data, or Nothing when the client has
    ''' closed the connection.
    ''' </summary>
    Private Function LeerMensaje(s As Stream, ByRef iTipo As Integer) As Byte()
        Dim oDatos As New MemoryStream
        Dim aCabecera(7) As Byte
        Do
            If Not LeerTodo(s, aCabecera) Then Return Nothing
            iTipo = aCabecera(0)
            Dim aCuerpo(aCabecera(2) * 256 + aCabecera(3) - 9) As Byte
            If Not LeerTodo(s, aCuerpo) Then Return Nothing
            oDatos.Write(aCuerpo, 0, aCuerpo.Length)
            ' Status bit 1 marks the last packet of the message.
            If (aCabecera(1) And 1) = 1 Then Return oDatos.ToArray()
        Loop
    End Function

    Private Function LeerTodo(s As Stream, aBuffer As Byte()) As Boolean
        Dim iLeidos As Integer = 0
        While iLeidos < aBuffer.Length
            Dim n As Integer = s.Read(aBuffer, iLeidos, aBuffer.Length - iLeidos)
            If n = 0 Then Return False
            iLeidos += n
        End While
        Return True
    End Function

    ''' <summary>
    ''' Sends a response message in packets of at most 4096 bytes, the size SqlClient starts with.
    ''' </summary>
    Private Sub Enviar(s As Stream, aDatos As Byte())
        Dim iPos As Integer = 0
        Dim iPaquete As Integer = 1
        Do
            Dim iLargo As Integer = Math.Min(4088, aDatos.Length - iPos)
            Dim iEstado As Integer = If(iPos + iLargo = aDatos.Length, 1, 0)
            Dim aCabecera As Byte() = {4, CByte(iEstado), CByte((iLargo + 8) >> 8), CByte((iLargo + 8) And 255), 0, 0, CByte(iPaquete And 255), 0}
            s.Write(aCabecera, 0, 8)
            s.Write(aDatos, iPos, iLargo)
            iPos += iLargo
            iPaquete += 1
        Loop While iPos < aDatos.Length
    End Sub

    Private Sub Login(w As BinaryWriter)
        ' ENVCHANGE of the collation, which SqlClient writes with its string parameters.
        w.Write(CByte(&HE3))
        w.Write(CUShort(8))
        w.Write(CByte(7))
        w.Write(CByte(5))
        w.Write(aColacion)
        w.Write(CByte(0))
        ' LOGINACK: interface SQL_TSQL, TDS 7.4, program name and version.
        w.Write(CByte(&HAD))
        w.Write(CUShort(1 + 4 + 1 + sNombreServidor.Length * 2 + 4))
        w.Write(CByte(1))
        w.Write(New Byte() {&H74, 0, 0, 4})
        EscribirBVarchar(w, sNombreServidor)
        w.Write(New Byte() {15, 0, 7, 208})
        Done(w, &HFD, 0, 0, 0)
    End Sub

    ''' <summary>
    ''' An RPC call of sp_executesql: the statement, the declaration of its parameters, then the
    ''' parameters themselves.
    ''' </summary>
    Private Sub Rpc(oMaria As MySqlConnection, w As BinaryWriter, aDatos As Byte())
        Dim r As New BinaryReader(New MemoryStream(aDatos))
        r.ReadBytes(BitConverter.ToInt32(aDatos, 0))
        Dim iNombre As Integer = r.ReadUInt16()
        Dim sProcedimiento As String = If(iNombre = &HFFFF, "#" & r.ReadUInt16(), Encoding.Unicode.GetString(r.ReadBytes(iNombre * 2)))
        r.ReadUInt16()
        Dim sSql As String = Nothing
        Dim oParametros As New List(Of MySqlParameter)
        Dim bOk As Boolean
        Try
            If sProcedimiento <> "#10" AndAlso sProcedimiento <> "sp_executesql" Then
                Throw New NotSupportedException("ServidorSql solo atiende sp_executesql, no " & sProcedimiento)
            End If
            Dim iParametro As Integer = 0
            While r.BaseStream.Position < aDatos.Length
                Dim sNombre As String = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
                r.ReadByte()
                Dim oValor As Object = LeerValor(r)
                If iParametro = 0 Then
                    sSql = oValor
                ElseIf iParametro > 1 Then
                    oParametros.Add(New MySqlParameter(sNombre, oValor))
                End If
                iParametro += 1
            End While
            bOk = Ejecutar(oMaria, w, sSql, oParametros, &HFF)
        Catch ex As Exception
            Errores(w, ex, &HFF)
        End Try
        ' RETURNSTATUS 0, then the DONEPROC that ends the response.
        w.Write(CByte(&H79))
        w.Write(0)
        Done(w, &HFE, If(bOk, 0, 2), 0, 0)
    End Sub

    ''' <summary>
    ''' Reads one RPC parameter value: nvarchar (nvarchar(max) as PLP chunks), int, float or bit,
    ''' as AddWithValue sends them.
    ''' </summary>
    Private Function LeerValor(r As BinaryReader) As Object
        Dim iTipo As Byte = r.ReadByte()
        Select Case iTipo
            Case &HE7 ' NVARCHAR
                Dim iMaximo As Integer = r.ReadUInt16()
                r.ReadBytes(5)
                Dim aTexto As Byte()
                If iMaximo = &HFFFF Then
                    aTexto = LeerPlp(r)
                Else
                    Dim iLargo As Integer = r.ReadUInt16()
                    aTexto = If(iLargo = &HFFFF, Nothing, r.ReadBytes(iLargo))
                End If
                If aTexto Is Nothing Then Return DBNull.Value
                Return Encoding.Unicode.GetString(aTexto)
            Case &H26, &H6D, &H68 ' INTN, FLTN, BITN
                r.ReadByte()
                Select Case r.ReadByte() * 1000 + iTipo
                    Case &H26, &H6D, &H68 : Return DBNull.Value
                    Case 1000 + &H26 : Return r.ReadByte()
                    Case 2000 + &H26 : Return r.ReadInt16()
                    Case 4000 + &H26 : Return r.ReadInt32()
                    Case 8000 + &H26 : Return r.ReadInt64()
                    Case 4000 + &H6D : Return r.ReadSingle()
                    Case 8000 + &H6D : Return r.ReadDouble()
                    Case 1000 + &H68 : Return r.ReadByte() <> 0
                End Select
        End Select
        Throw New NotSupportedException("ServidorSql no atiende el tipo TDS " & iTipo)
    End Function

    Private Function LeerPlp(r As BinaryReader) As Byte()
        If r.ReadUInt64() = UInt64.MaxValue Then Return Nothing
        Dim oTexto As New MemoryStream
        Dim iTrozo As Integer = r.ReadInt32()
        While iTrozo > 0
            oTexto.Write(r.ReadBytes(iTrozo), 0, iTrozo)
            iTrozo = r.ReadInt32()
        End While
        Return oTexto.ToArray()
    End Function

    ''' <summary>
    ''' Runs one statement in MariaDB and writes its result: column metadata and rows for a
    ''' select, the row count for the rest, an ERROR token when MariaDB refuses it. The closing
    ''' token is DONE for a batch and DONEINPROC, with DONE_MORE, inside an RPC.
    ''' </summary>
    Private Function Ejecutar(oMaria As MySqlConnection, w As BinaryWriter, sSql As String, oParametros As List(Of MySqlParameter), iFin As Byte) As Boolean
        Dim iMas As Integer = If(iFin = &HFF, 1, 0)
        Try
            Using oComando As New MySqlCommand(sSql, oMaria)
                If oParametros IsNot Nothing Then oComando.Parameters.AddRange(oParametros.ToArray())
                Using oLector As MySqlDataReader = oComando.ExecuteReader()
                    If oLector.FieldCount = 0 Then
                        ' DONE_COUNT with the rows affected; any command code but SELECT's.
                        Done(w, iFin, &H10 Or iMas, &HC3, oLector.RecordsAffected)
                        Return True
                    End If
                    Dim aTipos As New List(Of Byte())
                    w.Write(CByte(&H81))
                    w.Write(CUShort(oLector.FieldCount))
                    For i As Integer = 0 To oLector.FieldCount - 1
                        aTipos.Add(TipoTds(oLector.GetFieldType(i)))
                        w.Write(0)
                        w.Write(CUShort(1)) ' nullable
                        w.Write(aTipos(i))
                        EscribirBVarchar(w, oLector.GetName(i))
                    Next
                    Dim lFilas As Long = 0
                    While oLector.Read()
                        w.Write(CByte(&HD1))
                        For i As Integer = 0 To oLector.FieldCount - 1
                            EscribirValor(w, aTipos(i), oLector.GetValue(i))
                        Next
                        lFilas += 1
                    End While
                    Done(w, iFin, &H10 Or iMas, &HC1, lFilas)
                End Using
            End Using
            Return True
        Catch ex As Exception
            Errores(w, ex, iFin)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The TYPE_INFO of a column: bit, int, bigint, float, datetime, or nvarchar(max) for text and
    ''' anything else.
    ''' </summary>
    Private Function TipoTds(tTipo As Type) As Byte()
        Select Case Type.GetTypeCode(tTipo)
            Case TypeCode.Boolean : Return {&H68, 1}
            Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32 : Return {&H26, 4}
            Case TypeCode.UInt32, TypeCode.Int64, TypeCode.UInt64 : Return {&H26, 8}
            Case TypeCode.Single, TypeCode.Double, TypeCode.Decimal : Return {&H6D, 8}
            Case TypeCode.DateTime : Return {&H6F, 8}
        End Select
        Return {&HE7, &HFF, &HFF, 9, 4, &HD0, 0, &H34}
    End Function

    Private Sub EscribirValor(w As BinaryWriter, aTipo As Byte(), oValor As Object)
        If aTipo(0) = &HE7 Then
            ' PLP: total length, one chunk, terminator; NULL is the all-ones length.
            If IsDBNull(oValor) Then
                w.Write(UInt64.MaxValue)
                Return
            End If
            Dim aTexto As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(oValor, Globalization.CultureInfo.InvariantCulture))
            w.Write(CULng(aTexto.Length))
            If aTexto.Length > 0 Then
                w.Write(aTexto.Length)
                w.Write(aTexto)
            End If
            w.Write(0)
            Return
        End If
        If IsDBNull(oValor) Then
            w.Write(CByte(0))
            Return
        End If
        w.Write(aTipo(1))
        Select Case aTipo(0) * 100 + aTipo(1)
            Case &H68 * 100 + 1 : w.Write(CBool(oValor))
            Case &H26 * 100 + 4 : w.Write(CInt(oValor))
            Case &H26 * 100 + 8 : w.Write(CLng(oValor))
            Case &H6D * 100 + 8 : w.Write(CDbl(oValor))
            Case &H6F * 100 + 8
                ' Days since 1900-01-01, then three-hundredths of a second since midnight.
                Dim dFecha As Date = oValor
                w.Write((dFecha.Date - #1/1/1900#).Days)
                w.Write(CInt(dFecha.TimeOfDay.TotalMilliseconds * 3 / 10))
        End Select
    End Sub

    ''' <summary>
    ''' An ERROR token of class 16, so that SqlClient raises a SqlException with the message, then
    ''' the closing token with DONE_ERROR.
    ''' </summary>
    Private Sub Errores(w As BinaryWriter, ex As Exception, iFin As Byte)
        Dim iNumero As Integer = If(TypeOf ex Is MySqlException, CType(ex, MySqlException).Number, 50000)
        w.Write(CByte(&HAA))
        w.Write(CUShort(4 + 1 + 1 + 2 + ex.Message.Length * 2 + 1 + sNombreServidor.Length * 2 + 1 + 4))
        w.Write(iNumero)
        w.Write(CByte(1))
        w.Write(CByte(16))
        w.Write(CUShort(ex.Message.Length))
        w.Write(Encoding.Unicode.GetBytes(ex.Message))
        EscribirBVarchar(w, sNombreServidor)
        w.Write(CByte(0))
        w.Write(1)
        Done(w, iFin, 2 Or If(iFin = &HFF, 1, 0), 0, 0)
    End Sub

    Private Sub Done(w As BinaryWriter, iToken As Byte, iEstado As Integer, iComando As Integer, lFilas As Long)
        w.Write(iToken)
        w.Write(CUShort(iEstado))
        w.Write(CUShort(iComando))
        w.Write(lFilas)
    End Sub

    Private Sub EscribirBVarchar(w As BinaryWriter, sTexto As String)
        w.Write(CByte(sTexto.Length))
        w.Write(Encoding.Unicode.GetBytes(sTexto))
    End Sub
End Module
