' SqlServerStub: a small stand-in for SQL Server, for the tests and the example only; not SQL Server.
' It listens on a loopback port, loads the .sql files that it is given into an in-memory SQLite
' database (Mono.Data.Sqlite) and answers System.Data.SqlClient over TDS 7.4: PRELOGIN without
' encryption, LOGIN7, SQL batches and sp_executesql RPCs with Int, VarChar and NVarChar parameters.
' It runs the SQL that it is sent on SQLite, less T-SQL's TOP 100 PERCENT, which SQLite lacks.
' Start: mono SqlServerStub.exe PORT FILE.sql [FILE.sql ...]
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Mono.Data.Sqlite

Public Class SqlServerStub
    'SQL_Latin1_General_CP1_CI_AS: code page 1252 for VarChar values
    Private Shared ReadOnly bytCollation() As Byte = {&H9, &H4, &HD0, &H0, &H34}
    Private ReadOnly cnnDB As SqliteConnection
    Private ReadOnly objListener As TcpListener

    Public Shared Sub Main(ByVal args() As String)
        Dim objStub As New SqlServerStub(CInt(args(0)), args.Skip(1).ToArray)
        Console.WriteLine("SqlServerStub listening on 127.0.0.1:" & objStub.Port)
        Thread.Sleep(Timeout.Infinite)
    End Sub

    '埠號0時由系統指定可用的埠號
    Public Sub New(ByVal parPort As Integer, ByVal parSqlFiles() As String)
        cnnDB = New SqliteConnection("Data Source=:memory:")
        cnnDB.Open()
        For Each strFile In parSqlFiles
            Using cmdDB As New SqliteCommand(File.ReadAllText(strFile), cnnDB)
                cmdDB.ExecuteNonQuery()
            End Using
        Next
        objListener = New TcpListener(IPAddress.Loopback, parPort)
        objListener.Start()
        Call New Thread(AddressOf AcceptClients) With {.IsBackground = True}.Start()
    End Sub

    Public ReadOnly Property Port() As Integer
        Get
            Return CType(objListener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Private Sub AcceptClients()
        Do
            Dim objClient As TcpClient = objListener.AcceptTcpClient()
            Call New Thread(Sub() Serve(objClient)) With {.IsBackground = True}.Start()
        Loop
    End Sub

    Private Sub Serve(ByVal parClient As TcpClient)
        Using parClient
            Dim stmNet As NetworkStream = parClient.GetStream()
            Dim intType As Integer
            Try
                Dim bytMsg() As Byte = ReadMessage(stmNet, intType)
                While bytMsg IsNot Nothing
                    Select Case intType
                        Case &H12 'PRELOGIN: VERSION 15.0.2000, ENCRYPTION not supported
                            Reply(stmNet, {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 15, 0, 7, &HD0, 0, 0, 2})
                        Case &H10 'LOGIN7
                            ' The login is acknowledged without reading the user name or password,
                            ' whereas SQL Server rejects unknown logins.
                            Reply(stmNet, LoginAck())
                        Case &H1 'SQL batch, after ALL_HEADERS
                            Dim intSkip As Integer = BitConverter.ToInt32(bytMsg, 0)
                            Reply(stmNet, RunSql(Encoding.Unicode.GetString(bytMsg, intSkip, bytMsg.Length - intSkip), New Dictionary(Of String, Object), &HFD))
                        Case &H3 'RPC
                            Reply(stmNet, RunRpc(bytMsg))
                    End Select
                    bytMsg = ReadMessage(stmNet, intType)
                End While
            Catch ex As IOException
                '用戶端已斷線
            End Try
        End Using
    End Sub

    '讀取一則訊息(一或多個封包,至狀態EOM為止);連線關閉時傳回Nothing
    Private Function ReadMessage(ByVal parStream As Stream, ByRef parType As Integer) As Byte()
        Dim stmMsg As New MemoryStream
        Dim bytHeader(7) As Byte
        Do
            If Not ReadAll(parStream, bytHeader) Then Return Nothing
            parType = bytHeader(0)
            Dim bytBody(bytHeader(2) * 256 + bytHeader(3) - 9) As Byte
            If Not ReadAll(parStream, bytBody) Then Return Nothing
            stmMsg.Write(bytBody, 0, bytBody.Length)
        Loop Until (bytHeader(1) And 1) = 1
        Return stmMsg.ToArray
    End Function

    Private Function ReadAll(ByVal parStream As Stream, ByVal parBuffer() As Byte) As Boolean
        Dim intRead As Integer = 0
        While intRead < parBuffer.Length
            Dim intCount As Integer = parStream.Read(parBuffer, intRead, parBuffer.Length - intRead)
            If intCount = 0 Then Return False
            intRead += intCount
        End While
        Return True
    End Function

    '以表格結果封包(型別4)回覆,每個封包至多4096位元組
    Private Sub Reply(ByVal parStream As Stream, ByVal parData() As Byte)
        Dim intPos As Integer = 0
        Do
            Dim intLen As Integer = Math.Min(4088, parData.Length - intPos)
            Dim intStatus As Integer = If(intPos + intLen = parData.Length, 1, 0)
            parStream.Write({4, CByte(intStatus), CByte((intLen + 8) \ 256), CByte((intLen + 8) Mod 256), 0, 0, 1, 0}, 0, 8)
            parStream.Write(parData, intPos, intLen)
            intPos += intLen
        Loop While intPos < parData.Length
    End Sub

    Private Function LoginAck() As Byte()
        Dim stmOut As New MemoryStream
        Dim wrtOut As New BinaryWriter(stmOut)
        wrtOut.Write({&HE3, 8, 0, 7, 5}) 'ENVCHANGE: collation
        wrtOut.Write(bytCollation)
        wrtOut.Write(CByte(0))
        wrtOut.Write({&HAD, 36, 0, 1, &H74, 0, 0, 4}) 'LOGINACK, TDS 7.4
        WriteBVarChar(wrtOut, "SqlServerStub")
        wrtOut.Write({15, 0, 7, &HD0})
        WriteDone(wrtOut, &HFD, 0, 0)
        Return stmOut.ToArray
    End Function

    '參數:第一個為SQL,第二個為參數宣告,其餘依名稱傳入SQLite
    Private Function RunRpc(ByVal parMsg() As Byte) As Byte()
        Dim rdrMsg As New BinaryReader(New MemoryStream(parMsg), Encoding.Unicode)
        Dim strSql As String = Nothing
        Dim dicParams As New Dictionary(Of String, Object)
        Dim intIndex As Integer = 0
        Try
            rdrMsg.ReadBytes(rdrMsg.ReadInt32 - 4)
            ' An RPC that names its procedure by string is refused here, whereas SQL Server would
            ' run the named procedure.
            If rdrMsg.ReadUInt16 <> &HFFFF Then Throw New NotSupportedException("Only sp_executesql is supported.")
            ' The ProcID is not checked, so any numbered procedure runs as sp_executesql, unlike
            ' SQL Server, which runs the procedure with that ID.
            rdrMsg.ReadUInt16() 'ProcID 10: sp_executesql
            rdrMsg.ReadUInt16()
            While rdrMsg.BaseStream.Position < parMsg.Length
                Dim strName As New String(rdrMsg.ReadChars(rdrMsg.ReadByte))
                rdrMsg.ReadByte()
                Dim objValue As Object = ReadValue(rdrMsg)
                If intIndex = 0 Then
                    strSql = CStr(objValue)
                ElseIf intIndex > 1 Then
                    ' The declaration string is skipped, and values bind by name without being
                    ' checked against it. SQL Server rejects a parameter that is missing from the
                    ' declaration.
                    dicParams(strName) = objValue
                End If
                intIndex += 1
            End While
        Catch ex As Exception
            Return RunSql(Nothing, Nothing, &HFE, ex.Message)
        End Try
        Return RunSql(strSql, dicParams, &HFE)
    End Function

    Private Function ReadValue(ByVal parReader As BinaryReader) As Object
        Dim intType As Byte = parReader.ReadByte
        Select Case intType
            Case &H26 'INTN
                parReader.ReadByte()
                Select Case parReader.ReadByte
                    Case 0 : Return DBNull.Value
                    Case 1 : Return parReader.ReadByte
                    Case 2 : Return parReader.ReadInt16
                    Case 4 : Return parReader.ReadInt32
                    Case Else : Return parReader.ReadInt64
                End Select
            Case &HE7, &HA7, &HEF, &HAF 'NVARCHAR, VARCHAR, NCHAR, CHAR
                parReader.ReadUInt16()
                parReader.ReadBytes(5)
                Dim intLen As Integer = parReader.ReadUInt16
                If intLen = &HFFFF Then Return DBNull.Value
                Dim bytValue() As Byte = parReader.ReadBytes(intLen)
                Return If(intType = &HE7 OrElse intType = &HEF, Encoding.Unicode, Encoding.GetEncoding(1252)).GetString(bytValue)
            Case Else
                ' Only integer and character parameter types are read. SQL Server also accepts
                ' others, such as datetime, decimal or varbinary.
                Throw New NotSupportedException("Parameter type " & intType & " is not supported.")
        End Select
    End Function

    '執行SQL並以COLMETADATA、ROW、DONE(或DONEPROC)回覆;錯誤時以ERROR回覆
    Private Function RunSql(ByVal parSql As String, ByVal parParams As Dictionary(Of String, Object), ByVal parDoneToken As Byte, Optional ByVal parError As String = Nothing) As Byte()
        Dim stmOut As New MemoryStream
        Dim wrtOut As New BinaryWriter(stmOut)
        Dim strNames() As String = Nothing
        Dim lstRows As New List(Of Object())
        Dim lngCount As Long
        Try
            If parError IsNot Nothing Then Throw New NotSupportedException(parError)
            SyncLock cnnDB
                Using cmdDB As New SqliteCommand(Regex.Replace(parSql, "\bTop\s+100\s+Percent\b", "", RegexOptions.IgnoreCase), cnnDB)
                    For Each kvpParam In parParams
                        cmdDB.Parameters.AddWithValue(kvpParam.Key, kvpParam.Value)
                    Next
                    ' Only the first result set is read, so a batch with several SELECTs gets back
                    ' one result, whereas SQL Server returns one result per statement.
                    Using rdrDB As SqliteDataReader = cmdDB.ExecuteReader
                        strNames = Enumerable.Range(0, rdrDB.FieldCount).Select(Function(i) rdrDB.GetName(i)).ToArray
                        While rdrDB.Read
                            Dim objValues(rdrDB.FieldCount - 1) As Object
                            rdrDB.GetValues(objValues)
                            lstRows.Add(objValues)
                        End While
                        lngCount = If(strNames.Length > 0, lstRows.Count, rdrDB.RecordsAffected)
                    End Using
                End Using
            End SyncLock
        Catch ex As Exception
            Dim strMsg As String = ex.Message
            wrtOut.Write(CByte(&HAA))
            wrtOut.Write(CShort(4 + 1 + 1 + 2 + strMsg.Length * 2 + 1 + 26 + 1 + 4))
            ' Every error is reported as number 50000 with one fixed state and severity, instead
            ' of the error number SQL Server gives for each cause.
            wrtOut.Write(50000)
            wrtOut.Write({1, 16})
            wrtOut.Write(CShort(strMsg.Length))
            wrtOut.Write(Encoding.Unicode.GetBytes(strMsg))
            WriteBVarChar(wrtOut, "SqlServerStub")
            wrtOut.Write(CByte(0))
            wrtOut.Write(1)
            WriteDone(wrtOut, parDoneToken, 2, 0)
            Return stmOut.ToArray
        End Try
        If strNames.Length > 0 Then
            '整欄皆為整數(或NULL)時以bigint回覆,其餘以nvarchar(4000)回覆
            Dim blnInts() As Boolean = Enumerable.Range(0, strNames.Length).Select(Function(i) lstRows.All(Function(r) IsDBNull(r(i)) OrElse TypeOf r(i) Is Long OrElse TypeOf r(i) Is Integer)).ToArray
            ' Columns are declared only as bigint or nvarchar(4000), not their real types. A
            ' result with no rows counts as all-integer, so every column in it is sent as bigint.
            wrtOut.Write(CByte(&H81))
            wrtOut.Write(CShort(strNames.Length))
            For intI As Integer = 0 To strNames.Length - 1
                wrtOut.Write({0, 0, 0, 0, 1, 0})
                If blnInts(intI) Then
                    wrtOut.Write({&H26, 8})
                Else
                    wrtOut.Write({&HE7, &H40, &H1F})
                    wrtOut.Write(bytCollation)
                End If
                WriteBVarChar(wrtOut, strNames(intI))
            Next
            For Each objValues In lstRows
                wrtOut.Write(CByte(&HD1))
                For intI As Integer = 0 To strNames.Length - 1
                    If IsDBNull(objValues(intI)) Then
                        If blnInts(intI) Then wrtOut.Write(CByte(0)) Else wrtOut.Write(UShort.MaxValue)
                    ElseIf blnInts(intI) Then
                        wrtOut.Write(CByte(8))
                        wrtOut.Write(CLng(objValues(intI)))
                    Else
                        Dim bytValue() As Byte = Encoding.Unicode.GetBytes(objValues(intI).ToString)
                        wrtOut.Write(CUShort(bytValue.Length))
                        wrtOut.Write(bytValue)
                    End If
                Next
            Next
        End If
        WriteDone(wrtOut, parDoneToken, &H10, lngCount)
        Return stmOut.ToArray
    End Function

    Private Sub WriteBVarChar(ByVal parWriter As BinaryWriter, ByVal parText As String)
        parWriter.Write(CByte(parText.Length))
        parWriter.Write(Encoding.Unicode.GetBytes(parText))
    End Sub

    Private Sub WriteDone(ByVal parWriter As BinaryWriter, ByVal parToken As Byte, ByVal parStatus As Short, ByVal parCount As Long)
        parWriter.Write(parToken)
        parWriter.Write(parStatus)
        parWriter.Write(CShort(0))
        parWriter.Write(parCount)
    End Sub
End Class
