' SQL Server stand-in for PelsaTix, not SQL Server: a small TDS server on 127.0.0.1 that answers what
' clsCNN and clsDataSet send through System.Data.SqlClient (prelogin without encryption, login, SQL
' batches, the sp_executesql RPC of SqlCommandBuilder) and runs every statement in SQLite through
' Mono.Data.Sqlite. Of T-SQL it rewrites only "select top N" and @@IDENTITY.
' Usage: mono TdsServer.exe [port, default 1433] [SQLite file, default PelsaTix.db]
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Mono.Data.Sqlite

Module TdsServer
    ''' <summary>
    ''' Every nvarchar column and the login reply carry this one fixed collation, whatever the data
    ''' holds; SQL Server sends the collation of each column and database.
    ''' </summary>
    ReadOnly Collation As Byte() = {9, 4, &HD0, 0, &H34}

    Sub Main(ByVal args As String())
        Dim lPort As Integer = If(args.Length > 0, CInt(args(0)), 1433)
        Dim lFile As String = If(args.Length > 1, args(1), "PelsaTix.db")
        Dim lListener As New TcpListener(IPAddress.Loopback, lPort)

        ' The port can be bound again at once after a restart, while closed connections wait.
        lListener.Server.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
        lListener.Start()
        Console.WriteLine("SQL Server stand-in on 127.0.0.1," & lPort & ", SQLite file " & lFile)
        Do
            Dim lClient As TcpClient = lListener.AcceptTcpClient()
            Dim lThread As New Thread(Sub() Serve(lClient, lFile))
            lThread.IsBackground = True
            lThread.Start()
        Loop
    End Sub

    ''' <summary>
    ''' One client connection, with its own SQLite connection so that last_insert_rowid() is per session.
    ''' </summary>
    Sub Serve(ByVal pClient As TcpClient, ByVal pFile As String)
        Dim lStream As NetworkStream = pClient.GetStream()
        Dim lDb As New SqliteConnection("Data Source=" & pFile)
        Dim lType As Byte
        Dim lBody As Byte()

        lDb.Open()
        Try
            Do
                lBody = ReadMessage(lStream, lType)
                Dim lOut As New MemoryStream
                Dim w As New BinaryWriter(lOut)
                Select Case lType
                    Case &H12 ' PRELOGIN: version, and encryption not supported
                        w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 11, 0, 0, 0, 0, 0, 2})
                    ' Any user name and password is accepted without a check; SQL Server validates
                    ' the login and answers a wrong one with an error instead of LOGINACK.
                    Case &H10 ' LOGIN7: any user; collation, LOGINACK, DONE
                        Dim lName As Byte() = Encoding.Unicode.GetBytes("TdsServer")
                        w.Write(New Byte() {&HE3, 8, 0, 7, 5}) : w.Write(Collation) : w.Write(CByte(0))
                        w.Write(CByte(&HAD)) : w.Write(CShort(10 + lName.Length)) : w.Write(New Byte() {1, &H74, 0, 0, 4})
                        w.Write(CByte(lName.Length \ 2)) : w.Write(lName) : w.Write(New Byte() {11, 0, 8, &H34})
                        Done(w, &HFD, 0, 0, 0)
                    Case 1 ' SQL batch after ALL_HEADERS
                        Dim lSkip As Integer = BitConverter.ToInt32(lBody, 0)
                        Run(w, Encoding.Unicode.GetString(lBody, lSkip, lBody.Length - lSkip), Nothing, lDb)
                    Case 3 ' RPC: sp_executesql with statement, declarations, @p1 ...
                        Dim r As New BinaryReader(New MemoryStream(lBody))
                        Dim lParams As New List(Of Object())
                        r.ReadBytes(BitConverter.ToInt32(lBody, 0) + 6)
                        Do While r.BaseStream.Position < lBody.Length
                            Dim lParamName As String = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
                            r.ReadByte()
                            lParams.Add(New Object() {lParamName, ReadValue(r)})
                        Loop
                        Run(w, lParams(0)(1), lParams.GetRange(2, lParams.Count - 2), lDb)
                    ' An attention only gets a DONE with the attention flag and nothing is
                    ' cancelled, because each request has already been answered in full before the
                    ' next message is read; SQL Server stops the running request.
                    Case 6 ' attention
                        Done(w, &HFD, &H20, 0, 0)
                End Select
                Send(lStream, lOut.ToArray())
            Loop
        Catch ex As IOException
        Finally
            lDb.Close()
            pClient.Close()
        End Try
    End Sub

    Function ReadMessage(ByVal pStream As Stream, ByRef pType As Byte) As Byte()
        Dim lBody As New MemoryStream
        Dim lHeader As Byte()
        Dim lLength As Integer

        Do
            lHeader = ReadBytes(pStream, 8)
            pType = lHeader(0)
            lLength = lHeader(2) * 256 + lHeader(3) - 8
            lBody.Write(ReadBytes(pStream, lLength), 0, lLength)
        Loop Until (lHeader(1) And 1) = 1
        Return lBody.ToArray()
    End Function

    Function ReadBytes(ByVal pStream As Stream, ByVal pCount As Integer) As Byte()
        Dim lData(pCount - 1) As Byte
        Dim lRead As Integer = 0
        Dim n As Integer

        Do While lRead < pCount
            n = pStream.Read(lData, lRead, pCount - lRead)
            If n = 0 Then Throw New EndOfStreamException()
            lRead = lRead + n
        Loop
        Return lData
    End Function

    ''' <summary>
    ''' Sends a reply as packets of at most 4096 bytes, the client's packet size.
    ''' </summary>
    Sub Send(ByVal pStream As Stream, ByVal pData As Byte())
        Dim lPos As Integer = 0
        Dim lSize As Integer

        Do
            lSize = Math.Min(4088, pData.Length - lPos)
            pStream.Write(New Byte() {4, If(lPos + lSize = pData.Length, 1, 0), (lSize + 8) \ 256, (lSize + 8) Mod 256, 0, 0, 1, 0}, 0, 8)
            pStream.Write(pData, lPos, lSize)
            lPos = lPos + lSize
        Loop Until lPos = pData.Length
    End Sub

    ''' <summary>
    ''' Reads one RPC parameter value of the types that WriteResult gives to columns: INTN (int and
    ''' bigint), FLTN (float), BITN and NVARCHAR, as SqlClient sends them.
    ''' </summary>
    Function ReadValue(ByVal r As BinaryReader) As Object
        Dim lType As Byte = r.ReadByte()
        Dim lLen As Integer

        If lType = &HE7 Then
            lLen = r.ReadUInt16()
            r.ReadBytes(5)
            If lLen = &HFFFF Then
                If r.ReadUInt64() = UInt64.MaxValue Then Return DBNull.Value
                Dim lText As New MemoryStream
                lLen = r.ReadInt32()
                Do While lLen > 0
                    lText.Write(r.ReadBytes(lLen), 0, lLen)
                    lLen = r.ReadInt32()
                Loop
                Return Encoding.Unicode.GetString(lText.ToArray())
            End If
            lLen = r.ReadUInt16()
            If lLen = &HFFFF Then Return DBNull.Value
            Return Encoding.Unicode.GetString(r.ReadBytes(lLen))
        End If
        ' SQL Server accepts many more parameter types; this stub throws for any type but the four
        ' that WriteResult sends.
        If lType <> &H26 And lType <> &H6D And lType <> &H68 Then Throw New NotSupportedException("TDS type " & Hex(lType))
        r.ReadByte()
        lLen = r.ReadByte()
        If lLen = 0 Then Return DBNull.Value
        Dim b As Byte() = r.ReadBytes(lLen)
        If lType = &H68 Then Return b(0) <> 0
        If lType = &H6D Then Return BitConverter.ToDouble(b, 0)
        If lLen = 4 Then Return BitConverter.ToInt32(b, 0)
        Return BitConverter.ToInt64(b, 0)
    End Function

    ''' <summary>
    ''' Runs a statement in SQLite and writes its result set or row count, or the error, then DONE
    ''' (DONEINPROC and DONEPROC for an RPC, which comes with parameters).
    ''' </summary>
    Sub Run(ByVal w As BinaryWriter, ByVal pSql As String, ByVal pParams As List(Of Object()), ByVal pDb As SqliteConnection)
        Dim lFmtOnly As Boolean = Regex.IsMatch(pSql, "SET FMTONLY ON", RegexOptions.IgnoreCase)
        Dim lStatus As Integer = 0
        Dim lCurCmd As Integer = 0
        Dim lCount As Long = 0
        Dim lCmd As New SqliteCommand(pDb)

        Try
            pSql = Regex.Replace(pSql, "SET (FMTONLY|NO_BROWSETABLE) (ON|OFF);", "", RegexOptions.IgnoreCase).Trim()
            pSql = Regex.Replace(pSql, "@@IDENTITY", "last_insert_rowid()", RegexOptions.IgnoreCase)
            ' Statements reach SQLite otherwise unchanged, so other T-SQL syntax fails or behaves
            ' as SQLite defines it, unlike on SQL Server.
            lCmd.CommandText = Regex.Replace(pSql, "^(select\s+)top\s+(\d+)\s+(.*?);?$", "$1$3 limit $2", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If pParams IsNot Nothing Then
                For Each lParam As Object() In pParams
                    lCmd.Parameters.AddWithValue(lParam(0), lParam(1))
                Next
            End If
            Using lReader As SqliteDataReader = lCmd.ExecuteReader()
                If lReader.FieldCount > 0 Then
                    lCount = WriteResult(w, lReader, lFmtOnly)
                    lStatus = &H10
                    lCurCmd = &HC1
                ElseIf Regex.IsMatch(pSql, "^(insert|update|delete)\s", RegexOptions.IgnoreCase) Then
                    lCount = lReader.RecordsAffected
                    lStatus = &H10
                    lCurCmd = &HC3
                End If
            End Using
        Catch ex As Exception
            Dim lMsg As Byte() = Encoding.Unicode.GetBytes(ex.Message)
            ' Every failure is reported as error 50000, state 1, severity 16, carrying the SQLite
            ' message text; SQL Server gives each error its own number, state and severity.
            w.Write(CByte(&HAA)) : w.Write(CShort(14 + lMsg.Length)) : w.Write(50000) : w.Write(New Byte() {1, 16})
            w.Write(CShort(lMsg.Length \ 2)) : w.Write(lMsg) : w.Write(New Byte() {0, 0}) : w.Write(0)
            lStatus = 2
            lCurCmd = 0
            lCount = 0
        End Try
        If pParams Is Nothing Then
            Done(w, &HFD, lStatus, lCurCmd, lCount)
        ElseIf lStatus = 2 Then
            Done(w, &HFE, lStatus, &HE0, 0)
        Else
            Done(w, &HFF, lStatus Or 1, lCurCmd, lCount)
            Done(w, &HFE, 0, &HE0, 0)
        End If
    End Sub

    Sub Done(ByVal w As BinaryWriter, ByVal pToken As Byte, ByVal pStatus As Integer, ByVal pCurCmd As Integer, ByVal pCount As Long)
        w.Write(pToken) : w.Write(CShort(pStatus)) : w.Write(CShort(pCurCmd)) : w.Write(pCount)
    End Sub

    ''' <summary>
    ''' Writes COLMETADATA, TABNAME and COLINFO (base table and key, for SqlCommandBuilder) and the
    ''' rows, and returns their count. Columns are sent as bit, int, bigint, float or nvarchar(max);
    ''' only key columns are not nullable, and an autoincrement column is a read-only identity.
    ''' </summary>
    Function WriteResult(ByVal w As BinaryWriter, ByVal pReader As SqliteDataReader, ByVal pFmtOnly As Boolean) As Long
        Dim lSchema As DataTable = pReader.GetSchemaTable()
        Dim lRows As New List(Of Object())
        Dim lTables As New List(Of String)
        Dim lInfo As New MemoryStream
        Dim lFields As Integer = pReader.FieldCount
        Dim lTypes(lFields - 1) As TypeCode
        Dim lNullable(lFields - 1) As Boolean
        Dim i As Integer

        Do While Not pFmtOnly AndAlso pReader.Read()
            Dim lValues(lFields - 1) As Object
            pReader.GetValues(lValues)
            lRows.Add(lValues)
        Loop
        w.Write(CByte(&H81)) : w.Write(CShort(lFields))
        For i = 0 To lFields - 1
            Dim c As DataRow = lSchema.Rows(i)
            Dim lType As Type = If(IsDBNull(c("DataType")), GetType(Object), c("DataType"))
            For Each lValues As Object() In lRows
                If lType Is GetType(Object) AndAlso Not IsDBNull(lValues(i)) Then lType = lValues(i).GetType()
            Next
            Select Case Type.GetTypeCode(lType)
                Case TypeCode.Boolean, TypeCode.Int32, TypeCode.Int64, TypeCode.Double : lTypes(i) = Type.GetTypeCode(lType)
                Case TypeCode.Byte, TypeCode.Int16 : lTypes(i) = TypeCode.Int32
                Case TypeCode.Single, TypeCode.Decimal : lTypes(i) = TypeCode.Double
                Case Else : lTypes(i) = TypeCode.String
            End Select
            Dim lTable As String = If(IsDBNull(c("BaseTableName")), "", c("BaseTableName"))
            Dim lKey As Boolean = c("IsKey").Equals(True)
            lNullable(i) = Not lKey
            w.Write(0) : w.Write(CShort(If(lKey, 0, 1) Or If(c("IsAutoIncrement").Equals(True), &H10, 8)))
            Select Case lTypes(i)
                Case TypeCode.Boolean : w.Write(If(lKey, New Byte() {&H32}, New Byte() {&H68, 1}))
                Case TypeCode.Int32 : w.Write(If(lKey, New Byte() {&H38}, New Byte() {&H26, 4}))
                Case TypeCode.Int64 : w.Write(If(lKey, New Byte() {&H7F}, New Byte() {&H26, 8}))
                Case TypeCode.Double : w.Write(If(lKey, New Byte() {&H3E}, New Byte() {&H6D, 8}))
                Case Else : w.Write(New Byte() {&HE7, &HFF, &HFF}) : w.Write(Collation)
            End Select
            w.Write(CByte(c("ColumnName").Length)) : w.Write(Encoding.Unicode.GetBytes(c("ColumnName")))
            If lTable <> "" And Not lTables.Contains(lTable) Then lTables.Add(lTable)
            lInfo.Write(New Byte() {i + 1, lTables.IndexOf(lTable) + 1, If(lTable = "", 4, If(lKey, 8, 0))}, 0, 3)
        Next
        If lTables.Count > 0 Then
            Dim lNames As New MemoryStream
            For Each lTable As String In lTables
                lNames.WriteByte(1)
                lNames.Write(BitConverter.GetBytes(CShort(lTable.Length)), 0, 2)
                lNames.Write(Encoding.Unicode.GetBytes(lTable), 0, lTable.Length * 2)
            Next
            w.Write(CByte(&HA4)) : w.Write(CShort(lNames.Length)) : w.Write(lNames.ToArray())
            w.Write(CByte(&HA5)) : w.Write(CShort(lInfo.Length)) : w.Write(lInfo.ToArray())
        End If
        For Each lValues As Object() In lRows
            w.Write(CByte(&HD1))
            For i = 0 To lFields - 1
                WriteValue(w, lTypes(i), lNullable(i), lValues(i))
            Next
        Next
        Return lRows.Count
    End Function

    Sub WriteValue(ByVal w As BinaryWriter, ByVal pType As TypeCode, ByVal pNullable As Boolean, ByVal pValue As Object)
        If pType = TypeCode.String Then
            If IsDBNull(pValue) Then
                w.Write(UInt64.MaxValue)
                Exit Sub
            End If
            Dim lText As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(pValue, Globalization.CultureInfo.InvariantCulture))
            w.Write(CLng(lText.Length))
            If lText.Length > 0 Then w.Write(lText.Length) : w.Write(lText)
            w.Write(0)
            Exit Sub
        End If
        If IsDBNull(pValue) Then
            w.Write(CByte(0))
            Exit Sub
        End If
        Select Case pType
            Case TypeCode.Boolean
                If pNullable Then w.Write(CByte(1))
                w.Write(Convert.ToBoolean(pValue))
            Case TypeCode.Int32
                If pNullable Then w.Write(CByte(4))
                w.Write(Convert.ToInt32(pValue))
            Case TypeCode.Int64
                If pNullable Then w.Write(CByte(8))
                w.Write(Convert.ToInt64(pValue))
            Case Else
                If pNullable Then w.Write(CByte(8))
                w.Write(Convert.ToDouble(pValue))
        End Select
    End Sub

End Module
