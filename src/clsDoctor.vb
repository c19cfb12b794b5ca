Imports System.Data.SqlClient
Imports RenraRel.clsGlobals

''' <summary>
''' Imports the fixed-width doctor file into the PHYSIC table, keeping each record's MDID from the
''' file, and reports added and failed counts as XML.
''' </summary>
Public Class clsDoctor

#Region " Variables "

    Private Const TABLE = "PHYSIC"
    Private m_strFile As String = Application.StartupPath & "\Doctor.txt"
    Private srRecord As IO.StreamReader
    Private cmdLORRALOR As New SqlCommand
    Private nAdded As Long
    Private nFailed As Long

#End Region

#Region " Events "

    Public Event percentDone(ByVal strPercent As String)

#End Region

#Region " Methods "

    ''' <summary>
    ''' The order matters: the table is emptied and IDENTITY_INSERT is turned on before any insert
    ''' supplies MDID, and it is turned off afterward. If the file cannot be opened, the table is
    ''' left as it is and the result shows zero added and zero failed.
    ''' </summary>
    Public Function importRecords() As Xml.XmlNode
        nAdded = 0 : nFailed = 0
        Try
            If openFile() = True Then
                ' Empty the table.
                Call emptyRecords()

                ' Set the identity properties ON.
                Call identityInsert(True)

                ' Add the records.
                Call doImport()
                Call srRecord.Close()

                ' Set the identity properties OFF.
                Call identityInsert(False)
            End If
        Catch excError As Exception
            ' Ignore the error.  A failure will be reported via the function call.
        End Try

        ' Destroy the stream, and start a new command object for later calls.
        srRecord = Nothing : cmdLORRALOR = New SqlCommand

        ' Format the results.
        Return formatResults()
    End Function

    ''' <summary>
    ''' The name comes back already wrapped in single quotes with inner quotes doubled, and so does
    ''' the no-match text, so callers can splice either straight into another statement.
    ''' </summary>
    Public Function getDoctorName(ByVal MDID As Integer) As String
        ' Get a recordset for the doctor by ID.
        Dim strSQL As String = "SELECT (FirstName + ' ' + LastName) as DoctorName FROM [" & TABLE & "]" & _
            " WHERE MDID = " & MDID.ToString()

        Dim drDoctor As SqlDataReader
        With cmdLORRALOR
            .Connection = connectSQL()
            .CommandType = CommandType.Text
            .CommandText = strSQL
            ' CloseConnection closes the shared connection when the reader closes. connectSQL
            ' opens it again on the next call.
            drDoctor = .ExecuteReader(CommandBehavior.CloseConnection)
        End With

        ' Release the doctor record.
        If drDoctor.HasRows = True Then
            drDoctor.Read()
            getDoctorName = StringtoSQL(drDoctor.Item("DoctorName"))
            drDoctor.Close()
        Else
            drDoctor.Close()
            getDoctorName = "'No Doctor'"
        End If
    End Function

    Private Function openFile() As Boolean
        ' Open the file.
        Try
            srRecord = New IO.StreamReader(m_strFile)
            openFile = True
        Catch excError As Exception
            openFile = False
        End Try
    End Function

    ''' <summary>
    ''' Each line read counts as either added or failed, never both.
    ''' </summary>
    Private Function doImport() As Boolean

        ' Start reading the records.

        Dim nPercent As Integer

        Try
            ' Peek is checked only after the first pass, so an empty file still makes one pass.
            ' ReadLine then returns Nothing, Substring throws inside addRecord, and one failure is
            ' counted.
            Do
                If addRecord(srRecord.ReadLine()) = True Then
                    nAdded += 1
                Else
                    nFailed += 1
                End If

                ' Raise an event to signal the percentage done.
                nPercent = (srRecord.BaseStream.Position / srRecord.BaseStream.Length) * 100
                RaiseEvent percentDone(TABLE & " " & nPercent.ToString() & "%")
                ' This lets the form handle pending messages, such as repainting the progress
                ' text, between records.
                Application.DoEvents()
            Loop Until srRecord.Peek() = -1
        Catch excError As Exception
            ' Ignore the error.  A failure will be reported via the function call.
        End Try
    End Function

    ''' <summary>
    ''' This builds PHYSICImport with one Results child that carries the Added and Failed
    ''' attributes, and returns that root element.
    ''' </summary>
    Private Function formatResults() As Xml.XmlNode
        ' Make the new node.
        Dim xmlResults As New Xml.XmlDocument
        Dim xmlElement As Xml.XmlElement
        xmlElement = xmlResults.CreateNode(Xml.XmlNodeType.Element, "", TABLE & "Import", "")
        Dim xmlChildElement As Xml.XmlElement
        xmlChildElement = xmlResults.CreateNode(Xml.XmlNodeType.Element, "", "Results", "")

        ' Set the attributes.
        Dim xmlAttribute As Xml.XmlAttribute
        xmlAttribute = xmlResults.CreateAttribute("Added")
        xmlAttribute.Value = nAdded
        xmlChildElement.Attributes.Append(xmlAttribute)
        xmlAttribute = xmlResults.CreateAttribute("Failed")
        xmlAttribute.Value = nFailed
        xmlChildElement.Attributes.Append(xmlAttribute)

        ' Return the result.
        xmlElement.AppendChild(xmlChildElement)
        xmlResults.AppendChild(xmlElement)
        Return xmlResults.FirstChild
    End Function

    ''' <summary>
    ''' Errors are swallowed here, so if the delete fails the import goes on over the existing rows.
    ''' </summary>
    Private Sub emptyRecords()
        ' Delete all of the records in the table.
        Dim strSQL As String
        Try
            RaiseEvent percentDone("Empty " & TABLE & " table")
            Application.DoEvents()

            strSQL = "DELETE FROM [" & TABLE & "]"
            With cmdLORRALOR
                .Connection = connectSQL()
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .ExecuteNonQuery()
            End With
        Catch excError As Exception
            ' Ignore the error.  A failure will be reported via the function call.
        End Try
    End Sub

    ''' <summary>
    ''' IDENTITY_INSERT applies to the session. connectSQL returns the one shared connection, so
    ''' this and the inserts run on it.
    ''' </summary>
    Private Sub identityInsert(ByVal blnOn As Boolean)
        ' Set the ID property for manual numbering.
        Dim strSQL As String
        Try
            If blnOn = True Then
                strSQL = "SET IDENTITY_INSERT [" & TABLE & "] ON"
            Else
                strSQL = "SET IDENTITY_INSERT [" & TABLE & "] OFF"
            End If

            With cmdLORRALOR
                .Connection = connectSQL()
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .ExecuteNonQuery()
            End With
        Catch excError As Exception
            ' Ignore the error.  A failure will be reported via the function call.
        End Try
    End Sub

    ''' <summary>
    ''' Offsets are zero-based and the last field ends at 292 (280 + 12). A shorter line throws in
    ''' Substring and the record is counted as failed.
    ''' </summary>
    Private Function addRecord(ByVal LineRecord As String) As Boolean
        Try
            ' Variables
            Dim nAffected As Integer
            Dim MDID, UPIN, Rank As String
            Dim LastName, FirstName As String
            Dim Address, City, State As String
            Dim EIN, DEA, Telephone As String
            Dim ZIP, Fax, Taxonomy As String
            Dim strSQL As String
            Dim strNames() As String

            ' Format the data.
            strNames = StringtoName(LineRecord.Substring(0, 25), True)
            LastName = strNames(0)
            FirstName = strNames(1)
            DEA = StringtoSQL(LineRecord.Substring(25, 3))
            Address = StringtoSQL(LineRecord.Substring(28, 25))
            City = StringtoSQL(LineRecord.Substring(53, 16))
            ' Offset 69 is skipped between City and State, and offset 72 between State and ZIP.
            State = StringtoSQL(LineRecord.Substring(70, 2))
            ZIP = StringtoZip(LineRecord.Substring(73, 9))
            Fax = StringtoSQL(LineRecord.Substring(82, 9))
            Telephone = StringtoPhone(LineRecord.Substring(91, 12))
            ' A blank or non-numeric id becomes 0 rather than failing the record.
            MDID = StringtoNumber(LineRecord.Substring(103, 5), "9")
            EIN = StringtoSQL(LineRecord.Substring(108, 135))
            Taxonomy = StringtoSQL(LineRecord.Substring(243, 25))
            Rank = StringtoSQL(Replace(LineRecord.Substring(268, 12), "/", ") "))
            UPIN = StringtoPhone(LineRecord.Substring(280, 12))

            ' Build the SQL.
            strSQL = "INSERT INTO [" & TABLE & "] (MDID,LastName,FirstName,AddressLine1,City," & _
                "State,Zip,Telephone,Telephone2,FaxNumber,DEA,Comments) Values (" & MDID & _
                "," & LastName & "," & FirstName & "," & Address & "," & City & "," & _
                State & "," & ZIP & "," & Telephone & "," & UPIN & "," & Rank & "," & _
                Fax & "," & EIN & Taxonomy & ")"

            ' Execute the command to add the source record.
            With cmdLORRALOR
                .Connection = connectSQL()
                .CommandType = CommandType.Text
                .CommandText = strSQL
                nAffected = .ExecuteNonQuery()
            End With

            ' Check the result of the update.
            If nAffected = 1 Then
                addRecord = True
            End If
        Catch excError As Exception
            ' Ignore the error.  A failure will be returned via the function call.
        End Try
    End Function

#End Region

End Class
