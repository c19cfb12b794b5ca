' Part of the SQL Server stand-in (see Program.vb): one client connection, spoken to in TDS.
' Requests: PRELOGIN, LOGIN7, SQL batch and sp_executesql RPC with NVARCHAR parameters.
' Replies: result sets of NVARCHAR columns, row counts and errors, all made by SQLite.
Imports System.Globalization
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports Microsoft.Data.Sqlite

Public Class TdsSession

    Private Const PACKET_SIZE As Integer = 4096
    Private Const DONE_ERROR As UShort = &H2
    Private Const DONE_COUNT As UShort = &H10
    ' Latin1_General_CI_AS: the default collation the client needs to send string parameters.
    Private Shared ReadOnly s_abCollation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Private ReadOnly m_client As TcpClient
    Private m_stream As NetworkStream
    Private m_cn As SqliteConnection

    Public Sub New(ByVal client As TcpClient)
        m_client = client
    End Sub

    Public Sub Run()
        Try
            m_stream = m_client.GetStream()
            m_cn = Program.OpenDatabase()
            Do
                Dim nType As Byte
                Dim abMessage As Byte() = ReadMessage(nType)
                If abMessage Is Nothing Then Exit Do
                Select Case nType
                    Case &H12 : Send(Prelogin())
                    Case &H10 : Send(Login())
                    Case &H1 : Send(Batch(abMessage))
                    Case &H3 : Send(Rpc(abMessage))
                End Select
            Loop
        Catch ex As Exception
            ' A request it cannot read ends this connection only.
        Finally
            If m_cn IsNot Nothing Then m_cn.Dispose()
            m_client.Dispose()
        End Try
    End Sub

    ''' <summary>Reads the packets of one message; Nothing when the client has gone.</summary>
    Private Function ReadMessage(ByRef nType As Byte) As Byte()
        Dim ms As New MemoryStream
        Do
            Dim abHeader(7) As Byte
            If Not ReadAll(abHeader) Then Return Nothing
            nType = abHeader(0)
            Dim abBody((abHeader(2) * 256 + abHeader(3)) - 9) As Byte
            If Not ReadAll(abBody) Then Return Nothing
            ms.Write(abBody, 0, abBody.Length)
            If (abHeader(1) And 1) = 1 Then Return ms.ToArray()
        Loop
    End Function

    Private Function ReadAll(ByVal abBuffer As Byte()) As Boolean
        Dim nRead As Integer = 0
        While nRead < abBuffer.Length
            Dim n As Integer = m_stream.Read(abBuffer, nRead, abBuffer.Length - nRead)
            If n = 0 Then Return False
            nRead += n
        End While
        Return True
    End Function

    ''' <summary>Sends a reply as tabular-result packets.</summary>
    Private Sub Send(ByVal abReply As Byte())
        Dim nOffset As Integer = 0
        Dim nPacket As Byte = 1
        Do
            Dim nLength As Integer = Math.Min(PACKET_SIZE - 8, abReply.Length - nOffset)
            Dim blnLast As Boolean = nOffset + nLength = abReply.Length
            Dim abPacket(nLength + 7) As Byte
            abPacket(0) = &H4
            abPacket(1) = If(blnLast, CByte(1), CByte(0))
            abPacket(2) = CByte((nLength + 8) >> 8)
            abPacket(3) = CByte((nLength + 8) And &HFF)
            abPacket(6) = nPacket
            Array.Copy(abReply, nOffset, abPacket, 8, nLength)
            m_stream.Write(abPacket, 0, abPacket.Length)
            nOffset += nLength
            nPacket = CByte((nPacket + 1) And &HFF)
            If blnLast Then Exit Do
        Loop
    End Sub

    Private Function Prelogin() As Byte()
        ' Options VERSION, ENCRYPTION (not supported: no TLS), INSTOPT, THREADID and MARS (off).
        Dim abData As Byte() = {15, 0, 7, 208, 0, 0, &H2, 0, 0, 0, 0, 0, 0}
        Dim anOption As Byte() = {0, 1, 2, 3, 4}
        Dim anLength As Integer() = {6, 1, 1, 4, 1}
        Dim ms As New MemoryStream
        Dim nOffset As Integer = anOption.Length * 5 + 1
        For i As Integer = 0 To anOption.Length - 1
            ms.Write({anOption(i), CByte(nOffset >> 8), CByte(nOffset And &HFF), 0, CByte(anLength(i))}, 0, 5)
            nOffset += anLength(i)
        Next
        ms.WriteByte(&HFF)
        ms.Write(abData, 0, abData.Length)
        Return ms.ToArray()
    End Function

    Private Function Login() As Byte()
        Dim ms As New MemoryStream
        Dim bw As New BinaryWriter(ms)
        bw.Write(Token(&HE3, Sub(w)
                                 w.Write(CByte(1))
                                 BVarChar(w, "RXDATASQL")
                                 BVarChar(w, "master")
                             End Sub))
        bw.Write(Token(&HE3, Sub(w)
                                 w.Write(CByte(7)) : w.Write(CByte(5)) : w.Write(s_abCollation) : w.Write(CByte(0))
                             End Sub))
        bw.Write(Token(&HAD, Sub(w)
                                 w.Write(CByte(1))
                                 w.Write(New Byte() {&H74, 0, 0, &H4})
                                 BVarChar(w, "SQL Server stand-in")
                                 w.Write(New Byte() {15, 0, 7, 208})
                             End Sub))
        bw.Write(Done(&HFD, 0, 0))
        Return ms.ToArray()
    End Function

    Private Function Batch(ByVal abMessage As Byte()) As Byte()
        Dim nHeaders As Integer = BitConverter.ToInt32(abMessage, 0)
        Dim strSQL As String = Encoding.Unicode.GetString(abMessage, nHeaders, abMessage.Length - nHeaders)
        Return Execute(strSQL, New Dictionary(Of String, Object), &HFD)
    End Function

    ''' <summary>sp_executesql: @stmt, @params, then the parameters that @stmt names.</summary>
    Private Function Rpc(ByVal abMessage As Byte()) As Byte()
        Dim br As New BinaryReader(New MemoryStream(abMessage))
        br.ReadBytes(br.ReadInt32() - 4)
        If br.ReadUInt16() = &HFFFF Then br.ReadUInt16() Else Throw New NotSupportedException("named procedure")
        br.ReadUInt16()
        Dim nIndex As Integer = 0
        Dim strStatement As String = Nothing
        Dim dicParameters As New Dictionary(Of String, Object)
        While br.BaseStream.Position < br.BaseStream.Length
            Dim strName As String = Encoding.Unicode.GetString(br.ReadBytes(br.ReadByte() * 2))
            br.ReadByte()
            If br.ReadByte() <> &HE7 Then Throw New NotSupportedException("parameter type")
            br.ReadUInt16()
            br.ReadBytes(5)
            Dim nLength As Integer = br.ReadUInt16()
            Dim objValue As Object = If(nLength = &HFFFF, DBNull.Value, CObj(Encoding.Unicode.GetString(br.ReadBytes(nLength))))
            If nIndex = 0 Then strStatement = CStr(objValue)
            If nIndex >= 2 Then dicParameters(strName) = objValue
            nIndex += 1
        End While
        Dim abReply As Byte() = Execute(strStatement, dicParameters, &HFF)
        Dim ms As New MemoryStream
        ms.Write(abReply, 0, abReply.Length)
        ms.Write({&H79, 0, 0, 0, 0}, 0, 5)
        Dim abDone As Byte() = Done(&HFE, 0, 0)
        ms.Write(abDone, 0, abDone.Length)
        Return ms.ToArray()
    End Function

    ''' <summary>
    ''' Runs the statement on SQLite: its rows as NVARCHAR columns and their count, or the count
    ''' of the rows it changed, in a DONE token of the given kind; an ERROR token when it fails.
    ''' </summary>
    Private Function Execute(ByVal strSQL As String, ByVal dicParameters As Dictionary(Of String, Object), ByVal nDone As Byte) As Byte()
        Dim ms As New MemoryStream
        Dim bw As New BinaryWriter(ms)
        Try
            Dim strSQLite As String = Program.Translate(strSQL)
            If strSQLite.Trim().Length = 0 Then Return Done(nDone, 0, 0)
            Using cmd As SqliteCommand = m_cn.CreateCommand()
                cmd.CommandText = strSQLite
                For Each kv As KeyValuePair(Of String, Object) In dicParameters
                    cmd.Parameters.AddWithValue(kv.Key, kv.Value)
                Next
                Using rdr As SqliteDataReader = cmd.ExecuteReader()
                    Dim nCount As Long = 0
                    If rdr.FieldCount > 0 Then
                        bw.Write(CByte(&H81)) : bw.Write(CUShort(rdr.FieldCount))
                        For i As Integer = 0 To rdr.FieldCount - 1
                            bw.Write(0UI) : bw.Write(CUShort(1)) : bw.Write(CByte(&HE7)) : bw.Write(CUShort(8000))
                            bw.Write(s_abCollation)
                            BVarChar(bw, rdr.GetName(i))
                        Next
                        While rdr.Read()
                            bw.Write(CByte(&HD1))
                            For i As Integer = 0 To rdr.FieldCount - 1
                                If rdr.IsDBNull(i) Then
                                    bw.Write(&HFFFFUS)
                                Else
                                    Dim abValue As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(rdr.GetValue(i), CultureInfo.InvariantCulture))
                                    bw.Write(CUShort(abValue.Length)) : bw.Write(abValue)
                                End If
                            Next
                            nCount += 1
                        End While
                    Else
                        nCount = rdr.RecordsAffected
                    End If
                    bw.Write(Done(nDone, DONE_COUNT, nCount))
                End Using
            End Using
        Catch ex As Exception
            ms.SetLength(0)
            bw.Write(Token(&HAA, Sub(w)
                                     w.Write(50000) : w.Write(CByte(1)) : w.Write(CByte(16))
                                     Dim abText As Byte() = Encoding.Unicode.GetBytes(ex.Message)
                                     w.Write(CUShort(abText.Length \ 2)) : w.Write(abText)
                                     BVarChar(w, "(local)") : BVarChar(w, "") : w.Write(1)
                                 End Sub))
            bw.Write(Done(nDone, DONE_ERROR, 0))
        End Try
        bw.Flush()
        Return ms.ToArray()
    End Function

    Private Shared Function Done(ByVal nToken As Byte, ByVal nStatus As UShort, ByVal nCount As Long) As Byte()
        Dim ms As New MemoryStream
        Dim bw As New BinaryWriter(ms)
        bw.Write(nToken) : bw.Write(nStatus) : bw.Write(CUShort(0)) : bw.Write(CULng(nCount))
        Return ms.ToArray()
    End Function

    ''' <summary>A token of variable length: its type, the length of its data, the data.</summary>
    Private Shared Function Token(ByVal nType As Byte, ByVal write As Action(Of BinaryWriter)) As Byte()
        Dim ms As New MemoryStream
        Dim bw As New BinaryWriter(ms)
        write(bw)
        bw.Flush()
        Dim abData As Byte() = ms.ToArray()
        ms.SetLength(0)
        bw.Write(nType) : bw.Write(CUShort(abData.Length)) : bw.Write(abData)
        Return ms.ToArray()
    End Function

    Private Shared Sub BVarChar(ByVal bw As BinaryWriter, ByVal strValue As String)
        bw.Write(CByte(strValue.Length))
        bw.Write(Encoding.Unicode.GetBytes(strValue))
    End Sub

End Class
