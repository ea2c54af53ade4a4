' Stand-in for SQL Server: a small TDS 7.4 front end on 127.0.0.1:1433 for System.Data.SqlClient.
' It hands all SQL to MariaDB on 127.0.0.1:3307, each session in sql_mode=ORACLE, in the database
' that the login names (created if missing). A parameter @name becomes the user variable @name;
' a stored procedure runs as CALL name(@a, @b, ...) and its output values are read back from them.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Numerics
Imports System.Text
Imports MySqlConnector

Module TdsServer

    Const MariaDB As String = "Server=127.0.0.1;Port=3307;User ID=root;Pooling=false;AllowUserVariables=true;"
    ' Latin1_General_CI_AS.
    ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Sub Main()
        Dim listener As New TcpListener(IPAddress.Loopback, 1433)
        listener.Start()
        Console.WriteLine("TDS front end on 127.0.0.1:1433, SQL to MariaDB on 127.0.0.1:3307")
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim worker As New Threading.Thread(Sub() Call New Session(client).Serve())
            worker.IsBackground = True
            worker.Start()
        Loop
    End Sub

    ''' <summary>
    ''' A TDS type: Code is the TYPE_INFO byte, Size its length in bytes (&HFFFF: max).
    ''' </summary>
    Class TdsType
        Public Code As Byte
        Public Size As Integer
        Public Precision As Byte
        Public Scale As Byte
        Sub New(ByVal code As Byte, ByVal size As Integer, Optional ByVal precision As Byte = 0, Optional ByVal scale As Byte = 0)
            Me.Code = code : Me.Size = size : Me.Precision = precision : Me.Scale = scale
        End Sub
    End Class

    Class Param
        Public Name As String
        Public Output As Boolean
        Public Type As TdsType
        Public Value As Object
    End Class

    Class Session
        ReadOnly Client As TcpClient
        ReadOnly Net As NetworkStream
        Dim Db As MySqlConnection
        Dim PacketSize As Integer = 4096
        Dim Transaction As Long
        Dim Out As New MemoryStream
        Dim W As New BinaryWriter(Out)

        Sub New(ByVal client As TcpClient)
            Me.Client = client
            Net = client.GetStream()
        End Sub

        Sub Serve()
            Try
                Dim type As Byte
                Dim message As Byte() = ReadMessage(type)
                Do While message IsNot Nothing
                    Dim r As New BinaryReader(New MemoryStream(message))
                    Select Case type
                        Case &H12 : PreLogin()
                        Case &H10 : Login(message)
                        Case &H1 : Request(r, False)
                        Case &H3 : Request(r, True)
                        Case &HE : TransactionRequest(r)
                        Case &H6 : Done(&HFD, &H20, 0, 0)
                    End Select
                    Send()
                    message = ReadMessage(type)
                Loop
            Catch ex As Exception
                ' A session that fails ends alone; the front end goes on serving the others.
            Finally
                If Db IsNot Nothing Then Db.Dispose()
                Client.Close()
            End Try
        End Sub

#Region "Packets"
        Function ReadMessage(ByRef type As Byte) As Byte()
            Dim body As New MemoryStream
            Do
                Dim header As Byte() = ReadFull(8)
                If header Is Nothing Then Return Nothing
                type = header(0)
                body.Write(ReadFull(header(2) * 256 + header(3) - 8))
                If (header(1) And 1) = 1 Then Return body.ToArray()
            Loop
        End Function

        Function ReadFull(ByVal count As Integer) As Byte()
            Dim data(count - 1) As Byte
            Dim done As Integer = 0
            While done < count
                Dim n As Integer = Net.Read(data, done, count - done)
                If n = 0 Then Return Nothing
                done += n
            End While
            Return data
        End Function

        ' Sends what was written as tabular result packets of at most PacketSize bytes.
        Sub Send()
            Dim data As Byte() = Out.ToArray()
            Dim offset As Integer = 0
            Dim id As Byte = 1
            Do
                Dim length As Integer = Math.Min(PacketSize - 8, data.Length - offset)
                Dim last As Boolean = offset + length = data.Length
                Net.Write(New Byte() {&H4, If(last, 1, 0), (length + 8) >> 8, (length + 8) And &HFF, 0, 0, id, 0})
                Net.Write(data, offset, length)
                offset += length
                id = (id + 1) And &HFF
            Loop Until offset = data.Length
            Out.SetLength(0)
        End Sub
#End Region

#Region "Tokens"
        ' Serializes Byte, UShort, Integer, Long, Byte() and String (UCS-2) values as TDS does.
        Shared Function Bytes(ParamArray parts As Object()) As Byte()
            Dim buffer As New MemoryStream
            Dim bw As New BinaryWriter(buffer)
            For Each part As Object In parts
                If TypeOf part Is String Then
                    bw.Write(Encoding.Unicode.GetBytes(CStr(part)))
                Else
                    bw.Write(part)
                End If
            Next
            Return buffer.ToArray()
        End Function

        Shared Function BVarChar(ByVal text As String) As Byte()
            Return Bytes(CByte(text.Length), text)
        End Function

        Shared Function BVarByte(ByVal data As Byte()) As Byte()
            If data Is Nothing Then Return {0}
            Return Bytes(CByte(data.Length), data)
        End Function

        Sub Token(ByVal code As Byte, ByVal body As Byte())
            W.Write(code)
            W.Write(CUShort(body.Length))
            W.Write(body)
        End Sub

        Sub Done(ByVal code As Byte, ByVal status As Integer, ByVal command As Integer, ByVal count As Long)
            W.Write(code)
            W.Write(CUShort(status))
            W.Write(CUShort(command))
            W.Write(count)
        End Sub

        Sub ErrorToken(ByVal ex As Exception)
            ' Error numbers are MariaDB's own, or 50000 for any other exception, with class 16 and
            ' state 1 fixed. A client therefore sees different numbers from those SQL Server would
            ' raise for the same fault.
            Dim number As Integer = If(TypeOf ex Is MySqlException, CType(ex, MySqlException).Number, 50000)
            Token(&HAA, Bytes(number, CByte(1), CByte(16), CUShort(ex.Message.Length), ex.Message, BVarChar("TdsStub"), BVarChar(""), 1))
        End Sub

        Sub WriteTypeInfo(ByVal t As TdsType)
            W.Write(t.Code)
            Select Case t.Code
                Case &HE7
                    W.Write(CUShort(t.Size))
                    W.Write(Collation)
                Case &H6A
                    W.Write(CByte(17))
                    W.Write(t.Precision)
                    W.Write(t.Scale)
                Case Else
                    W.Write(CByte(t.Size))
            End Select
        End Sub

        Sub WriteValue(ByVal t As TdsType, ByVal value As Object)
            Dim isNull As Boolean = value Is Nothing OrElse value Is DBNull.Value
            Select Case t.Code
                Case &HE7
                    Dim text As Byte() = If(isNull, Nothing, Encoding.Unicode.GetBytes(CStr(value)))
                    If t.Size <> &HFFFF Then
                        W.Write(If(isNull, UShort.MaxValue, CUShort(text.Length)))
                        If Not isNull Then W.Write(text)
                    ElseIf isNull Then
                        W.Write(ULong.MaxValue)
                    Else
                        W.Write(CLng(text.Length))
                        If text.Length > 0 Then W.Write(text.Length) : W.Write(text)
                        W.Write(0)
                    End If
                Case &H6A
                    If isNull Then W.Write(CByte(0)) : Return
                    Dim number As Decimal = CDec(value)
                    Dim magnitude As New BigInteger(Math.Round(Math.Abs(number), t.Scale) * CDec(10 ^ t.Scale))
                    Dim digits(15) As Byte
                    magnitude.ToByteArray(True).CopyTo(digits, 0)
                    W.Write(CByte(17))
                    W.Write(CByte(If(number < 0, 0, 1)))
                    W.Write(digits)
                Case Else
                    If isNull Then W.Write(CByte(0)) : Return
                    W.Write(CByte(t.Size))
                    Select Case t.Code
                        Case &H68 : W.Write(CByte(If(CBool(value), 1, 0)))
                        Case &H6D : If t.Size = 8 Then W.Write(CDbl(value)) Else W.Write(CSng(value))
                        Case &H6F
                            Dim moment As DateTime = CDate(value)
                            W.Write((moment.Date - #1/1/1900#).Days)
                            W.Write(CUInt(Math.Round(moment.TimeOfDay.TotalMilliseconds * 0.3)))
                        Case Else
                            Select Case t.Size
                                Case 1 : W.Write(CByte(value))
                                Case 2 : W.Write(CShort(value))
                                Case 4 : W.Write(CInt(value))
                                Case Else : W.Write(CLng(value))
                            End Select
                    End Select
            End Select
        End Sub
#End Region

#Region "Login"
        Sub PreLogin()
            ' VERSION, ENCRYPTION (not supported: all in clear), MARS off.
            W.Write(New Byte() {0, 0, 16, 0, 6, 1, 0, 22, 0, 1, 4, 0, 23, 0, 1, &HFF,
                                16, 0, 0, 0, 0, 0, 2, 0})
        End Sub

        Sub Login(ByVal login As Byte())
            ' Only the database name and the packet size are read from the login. The user name
            ' and password are never checked, whereas SQL Server refuses a login whose credentials
            ' it does not accept.
            Dim database As String = Encoding.Unicode.GetString(login, BitConverter.ToUInt16(login, 68), 2 * BitConverter.ToUInt16(login, 70))
            PacketSize = BitConverter.ToInt32(login, 8)
            Try
                Using admin As New MySqlConnection(MariaDB)
                    admin.Open()
                    ' A requested database that does not exist is created here, whereas SQL Server
                    ' fails a login to a database it does not have.
                    Call New MySqlCommand("CREATE DATABASE IF NOT EXISTS `" & database & "`", admin).ExecuteNonQuery()
                End Using
                Db = New MySqlConnection(MariaDB & "Database=" & database)
                Db.Open()
                Call New MySqlCommand("SET SESSION sql_mode=ORACLE", Db).ExecuteNonQuery()
            Catch ex As MySqlException
                ErrorToken(ex)
                Done(&HFD, 2, 0, 0)
                Return
            End Try
            Token(&HE3, Bytes(CByte(1), BVarChar(database), BVarChar("master")))
            Token(&HE3, Bytes(CByte(7), BVarByte(Collation), CByte(0)))
            Token(&HE3, Bytes(CByte(4), BVarChar(PacketSize.ToString()), BVarChar("4096")))
            Token(&HAD, Bytes(CByte(1), New Byte() {&H74, 0, 0, 4}, BVarChar("TdsStub"), New Byte() {16, 0, 0, 0}))
            Done(&HFD, 0, 0, 0)
        End Sub
#End Region

#Region "Requests"
        ' A SQL batch, or an RPC: sp_executesql (ProcID 10) or a named stored procedure.
        Sub Request(ByVal r As BinaryReader, ByVal isRpc As Boolean)
            r.ReadBytes(r.ReadInt32() - 4)
            Dim sql As String
            Dim params As New List(Of Param)
            Dim skipped As Integer = 0
            If Not isRpc Then
                sql = Encoding.Unicode.GetString(r.ReadBytes(CInt(r.BaseStream.Length - r.BaseStream.Position)))
            Else
                Dim nameLength As UShort = r.ReadUInt16()
                Dim proc As String = If(nameLength = &HFFFF, "#" & r.ReadUInt16(), Encoding.Unicode.GetString(r.ReadBytes(nameLength * 2)))
                r.ReadUInt16()
                While r.BaseStream.Position < r.BaseStream.Length
                    params.Add(ReadParam(r))
                End While
                ' Only sp_executesql is recognised by its ProcID. Any other ProcID becomes a CALL
                ' of a procedure named "#" and the number, whereas SQL Server runs its own system
                ' procedure for that ID.
                If proc = "#10" Then
                    sql = CStr(params(0).Value)
                    skipped = Math.Min(2, params.Count)
                    params.RemoveRange(0, skipped)
                Else
                    sql = "CALL " & proc & "(" & String.Join(", ", params.Select(Function(p) p.Name)) & ")"
                End If
            End If
            Dim doneCode As Byte = If(isRpc, &HFF, &HFD)
            Dim status As Integer = 0
            Try
                If params.Count > 0 Then
                    Dim bind As New MySqlCommand("SET " & String.Join(", ", params.Select(Function(p, i) p.Name & " = @tds" & i)), Db)
                    For i As Integer = 0 To params.Count - 1
                        bind.Parameters.AddWithValue("@tds" & i, params(i).Value)
                    Next
                    bind.ExecuteNonQuery()
                End If
                Run(sql, doneCode)
                If isRpc Then
                    ' The return status sent is always 0, whereas SQL Server sends the value the
                    ' procedure returned.
                    W.Write(CByte(&H79))
                    W.Write(0)
                    ReturnValues(params, skipped)
                End If
            Catch ex As MySqlException
                ErrorToken(ex)
                status = 2
            End Try
            Done(If(isRpc, &HFE, &HFD), status, 0, 0)
        End Sub

        ' Runs sql on MariaDB and writes each result set and the rows it affected.
        Sub Run(ByVal sql As String, ByVal doneCode As Byte)
            Using command As New MySqlCommand(sql, Db), reader As MySqlDataReader = command.ExecuteReader()
                Do
                    If reader.FieldCount > 0 Then
                        Dim schema = reader.GetColumnSchema()
                        Dim types As New List(Of TdsType)
                        W.Write(CByte(&H81))
                        W.Write(CUShort(reader.FieldCount))
                        For i As Integer = 0 To reader.FieldCount - 1
                            types.Add(ColumnType(reader.GetFieldType(i), If(schema(i).NumericScale, 0)))
                            W.Write(0)
                            W.Write(CUShort(1))
                            WriteTypeInfo(types(i))
                            W.Write(BVarChar(reader.GetName(i)))
                        Next
                        Dim rows As Long = 0
                        While reader.Read()
                            W.Write(CByte(&HD1))
                            For i As Integer = 0 To reader.FieldCount - 1
                                WriteValue(types(i), reader.GetValue(i))
                            Next
                            rows += 1
                        End While
                        Done(doneCode, &H11, &HC1, rows)
                    End If
                Loop While reader.NextResult()
                reader.Close()
                If reader.RecordsAffected >= 0 Then Done(doneCode, &H11, 0, reader.RecordsAffected)
            End Using
        End Sub

        ' Reads the output parameters back from their user variables, in the type they were sent in.
        Sub ReturnValues(ByVal params As List(Of Param), ByVal skipped As Integer)
            Dim outputs As List(Of Param) = params.Where(Function(p) p.Output).ToList()
            If outputs.Count = 0 Then Return
            Dim values(outputs.Count - 1) As Object
            Using reader As MySqlDataReader = New MySqlCommand("SELECT " & String.Join(", ", outputs.Select(Function(p) p.Name)), Db).ExecuteReader()
                reader.Read()
                reader.GetValues(values)
            End Using
            For i As Integer = 0 To outputs.Count - 1
                Dim t As TdsType = outputs(i).Type
                ' A money output parameter comes back as decimal, and any type outside this list
                ' comes back as nvarchar(max). SQL Server returns each output parameter in the
                ' type it was declared with.
                If t.Code = &H6C Then t = New TdsType(&H6A, 17, t.Precision, t.Scale)
                If Not {&H26, &H68, &H6D, &H6F, &H6A}.Contains(t.Code) Then t = New TdsType(&HE7, &HFFFF)
                W.Write(CByte(&HAC))
                W.Write(CUShort(skipped + params.IndexOf(outputs(i))))
                W.Write(BVarChar(outputs(i).Name))
                W.Write(CByte(1))
                W.Write(0)
                W.Write(CUShort(0))
                WriteTypeInfo(t)
                WriteValue(t, values(i))
            Next
        End Sub

        ''' <summary>
        ''' Result columns come back in only these few types: every integer of 32 bits or less as a
        ''' 4-byte int, every floating type as an 8-byte float, and anything else as nvarchar(max)
        ''' with the fixed collation. SQL Server reports each column in its declared type.
        ''' </summary>
        Shared Function ColumnType(ByVal type As Type, ByVal scale As Integer) As TdsType
            Select Case System.Type.GetTypeCode(type)
                Case TypeCode.Boolean : Return New TdsType(&H68, 1)
                Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32 : Return New TdsType(&H26, 4)
                Case TypeCode.UInt32, TypeCode.Int64, TypeCode.UInt64 : Return New TdsType(&H26, 8)
                Case TypeCode.Single, TypeCode.Double : Return New TdsType(&H6D, 8)
                Case TypeCode.Decimal : Return New TdsType(&H6A, 17, 38, scale)
                Case TypeCode.DateTime : Return New TdsType(&H6F, 8)
                Case Else : Return New TdsType(&HE7, &HFFFF)
            End Select
        End Function

        Function ReadParam(ByVal r As BinaryReader) As Param
            Dim p As New Param
            p.Name = Encoding.Unicode.GetString(r.ReadBytes(2 * r.ReadByte()))
            p.Output = (r.ReadByte() And 1) = 1
            Dim code As Byte = r.ReadByte()
            Select Case code
                Case &H26, &H68, &H6D, &H6F
                    p.Type = New TdsType(code, r.ReadByte())
                    Dim length As Byte = r.ReadByte()
                    If length = 0 Then
                        p.Value = DBNull.Value
                    ElseIf code = &H68 Then
                        p.Value = r.ReadByte() <> 0
                    ElseIf code = &H6D Then
                        p.Value = If(length = 8, r.ReadDouble(), CDbl(r.ReadSingle()))
                    ElseIf code = &H6F Then
                        p.Value = #1/1/1900#.AddDays(r.ReadInt32()).AddMilliseconds(Math.Round(r.ReadUInt32() / 0.3))
                    Else
                        p.Value = If(length = 1, r.ReadByte(), If(length = 2, r.ReadInt16(), If(length = 4, r.ReadInt32(), r.ReadInt64())))
                    End If
                Case &H6A, &H6C
                    p.Type = New TdsType(code, r.ReadByte(), r.ReadByte(), r.ReadByte())
                    Dim length As Byte = r.ReadByte()
                    If length = 0 Then
                        p.Value = DBNull.Value
                    Else
                        Dim positive As Boolean = r.ReadByte() = 1
                        Dim number As Decimal = CDec(New BigInteger(r.ReadBytes(length - 1), True)) / CDec(10 ^ p.Type.Scale)
                        p.Value = If(positive, number, -number)
                    End If
                Case &H62
                    ' sql_variant, as CreateCharParam sends it: a string with its collation and length.
                    p.Type = New TdsType(code, r.ReadInt32())
                    Dim length As Integer = r.ReadInt32()
                    If length = 0 Then
                        p.Value = DBNull.Value
                    Else
                        Dim baseType As Byte = r.ReadByte()
                        Dim propBytes As Byte = r.ReadByte()
                        r.ReadBytes(propBytes)
                        p.Value = Text(baseType, r.ReadBytes(length - 2 - propBytes))
                    End If
                Case Else
                    ' Strings and binaries: a USHORT size, a collation for strings, then the value
                    ' with a USHORT length, or in chunks (PLP) where the size is max.
                    p.Type = New TdsType(code, r.ReadUInt16())
                    ' The collation sent with a string parameter is skipped, so a non-Unicode
                    ' string is always decoded as Latin-1. SQL Server would use the code page of
                    ' the collation that was sent.
                    If code <> &HA5 AndAlso code <> &HAD Then r.ReadBytes(5)
                    Dim data As Byte() = Nothing
                    If p.Type.Size <> &HFFFF Then
                        Dim length As UShort = r.ReadUInt16()
                        If length <> &HFFFF Then data = r.ReadBytes(length)
                    ElseIf r.ReadUInt64() <> ULong.MaxValue Then
                        Dim chunks As New MemoryStream
                        Dim chunk As Integer = r.ReadInt32()
                        While chunk > 0
                            chunks.Write(r.ReadBytes(chunk))
                            chunk = r.ReadInt32()
                        End While
                        data = chunks.ToArray()
                    End If
                    p.Value = If(data Is Nothing, DBNull.Value, Text(code, data))
            End Select
            Return p
        End Function

        Shared Function Text(ByVal code As Byte, ByVal data As Byte()) As Object
            Select Case code
                Case &HE7, &HEF : Return Encoding.Unicode.GetString(data)
                Case &HA7, &HAF : Return Encoding.Latin1.GetString(data)
                Case Else : Return data
            End Select
        End Function

        ' Begin (5), commit (7) and rollback (8), with the transaction descriptor in their ENVCHANGEs.
        Sub TransactionRequest(ByVal r As BinaryReader)
            r.ReadBytes(r.ReadInt32() - 4)
            Dim request As UShort = r.ReadUInt16()
            Dim descriptor As Byte() = BitConverter.GetBytes(Transaction)
            Try
                Select Case request
                    Case 5
                        Call New MySqlCommand("START TRANSACTION", Db).ExecuteNonQuery()
                        Transaction += 1
                        Token(&HE3, Bytes(CByte(8), BVarByte(BitConverter.GetBytes(Transaction)), CByte(0)))
                    Case 7
                        Call New MySqlCommand("COMMIT", Db).ExecuteNonQuery()
                        Token(&HE3, Bytes(CByte(9), CByte(0), BVarByte(descriptor)))
                    Case 8
                        Call New MySqlCommand("ROLLBACK", Db).ExecuteNonQuery()
                        Token(&HE3, Bytes(CByte(10), CByte(0), BVarByte(descriptor)))
                End Select
                ' Any request type other than begin, commit or rollback, such as a save point,
                ' gets only this DONE and changes nothing, whereas SQL Server carries it out.
                Done(&HFD, 0, 0, 0)
            Catch ex As MySqlException
                ErrorToken(ex)
                Done(&HFD, 2, 0, 0)
            End Try
        End Sub
#End Region

    End Class

End Module
