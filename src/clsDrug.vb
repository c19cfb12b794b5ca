Imports System.Data.SqlClient
Imports RenraRel.clsGlobals

''' <summary>
''' Imports the fixed-width drug file into the DRUG table, keeping each record's DrugID from the
''' file, and reports added and failed counts as XML.
''' </summary>
Public Class clsDrug

#Region " Variables "

    Private Const TABLE = "DRUG"
    Private m_strFile As String = Application.StartupPath & "\Drug.txt"
    Private srRecord As IO.StreamReader
    Private cmdLORRALOR As New SqlCommand
    Private nAdded As Long
    Private nFailed As Long
    Private xmlResults As Xml.XmlDocument


#End Region

#Region " Events "

    Public Event percentDone(ByVal strPercent As String)

#End Region

#Region " Methods "

    ''' <summary>
    ''' The table is emptied and IDENTITY_INSERT is turned on before the inserts supply DrugID, then
    ''' it is turned off. If the file cannot be opened, nothing is deleted and both counts stay
    ''' zero.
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

        ' Start a new command object for later calls, and destroy the stream.
        cmdLORRALOR = New SqlCommand : srRecord = Nothing

        ' Format the results.
        Return formatResults()
    End Function

    ''' <summary>
    ''' Slot 0 holds the name, strength and dosage joined by spaces, and slot 1 holds the NDC, both
    ''' quoted for SQL. With no match, slot 0 is 'No Drug' in quotes and slot 1 is the bare word
    ''' NULL, so either can be spliced in. Slot 2 is declared but never filled.
    ''' </summary>
    Public Function getDrugNameNDC(ByVal DrugID As Integer) As String()
        ' Get a recordset for the drug by ID.
        Dim strSQL As String = "SELECT (Name + ' ' + Strength + ' ' + Dosage) as DrugName,NDC FROM " & _
            "[" & TABLE & "] WHERE DrugID = " & DrugID.ToString()

        Dim drDrug As SqlDataReader
        With cmdLORRALOR
            .Connection = connectSQL()
            .CommandType = CommandType.Text
            .CommandText = strSQL
            ' CloseConnection shuts the shared connection when the reader closes. connectSQL
            ' reopens it on the next call.
            drDrug = .ExecuteReader(CommandBehavior.CloseConnection)
        End With

        ' Release the drug record.
        Dim strReturn(2) As String
        If drDrug.HasRows = True Then
            drDrug.Read()
            strReturn(0) = StringtoSQL(drDrug.Item("DrugName"))
            strReturn(1) = StringtoSQL(drDrug.Item("NDC"))
            drDrug.Close()
            Return strReturn
        Else
            drDrug.Close()
            strReturn(0) = "'No Drug'"
            strReturn(1) = "NULL"
            Return strReturn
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

    Private Sub doImport()

        ' Start reading the records.

        Dim nPercent As Integer

        Try
            Do
                ' Peek is tested only at the bottom, so an empty file still runs one pass and
                ' counts one failure.
                If addRecord(srRecord.ReadLine()) = True Then
                    nAdded += 1
                Else
                    nFailed += 1
                End If

                ' Raise an event to signal the percentage done.
                nPercent = (srRecord.BaseStream.Position / srRecord.BaseStream.Length) * 100
                RaiseEvent percentDone(TABLE & " " & nPercent.ToString() & "%")
                ' This lets the form repaint the progress text between records.
                Application.DoEvents()
            Loop Until srRecord.Peek() = -1
        Catch excError As Exception
            ' Ignore the error.  A failure will be reported via the function call.
        End Try
    End Sub

    ''' <summary>
    ''' This builds DRUGImport with a Results child holding the Added and Failed attributes. The
    ''' document is kept in a field and replaced on each call.
    ''' </summary>
    Private Function formatResults() As Xml.XmlNode
        ' Make the new node.
        xmlResults = New Xml.XmlDocument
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
    ''' Any failure is swallowed, so the import continues even if the old rows remain.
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
    ''' This is session-scoped, and it relies on the single shared connection used by the inserts.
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
    ''' The layout ends at offset 88 (81 + 7). A shorter line throws in Substring and counts as
    ''' failed.
    ''' </summary>
    Private Function addRecord(ByVal LineRecord As String) As Boolean
        Try
            ' Variables
            Dim nAffected As Integer
            Dim Drugid, PackageSize, Generic As String
            Dim Name, Dosage, Schedule As String
            Dim GCN, Strength, NDC As String
            Dim AWP, Metric As String
            Dim Cost, Price As Double
            Dim strSQL As String

            ' Format the data.
            Name = StringtoSQL(LineRecord.Substring(0, 19))
            Strength = StringtoSQL(LineRecord.Substring(19, 9))
            Dosage = StringtoSQL(LineRecord.Substring(28, 3))
            PackageSize = StringtoNumber(LineRecord.Substring(31, 6), "9")
            Drugid = StringtoNumber(LineRecord.Substring(37, 5), "9")
            NDC = StringtoSQL(LineRecord.Substring(42, 11))
            GCN = StringtoSQL(LineRecord.Substring(53, 9))
            Schedule = StringtoSQL(LineRecord.Substring(62, 1))
            Metric = StringtoSQL(LineRecord.Substring(63, 3))
            ' The result is "1" only when the character is exactly "G". The comparison is
            ' case-sensitive and the value is not trimmed.
            Generic = StringtoBit(LineRecord.Substring(66, 1), "G")
            ' The 5.2 format splits seven digits into five whole digits and two decimal places, so
            ' "0012345" gives 123.45.
            AWP = StringtoNumber(LineRecord.Substring(67, 7), "5.2")
            Cost = StringtoNumber(LineRecord.Substring(74, 7), "5.2")
            Price = StringtoNumber(LineRecord.Substring(81, 7), "5.2")

            ' Build the SQL.
            strSQL = "INSERT INTO [" & TABLE & "] (DrugID, Name, Dosage,PackageSize," & _
                "NDC,Schedule,AWP,Cost,GCN,Strength,Generic) Values (" & Drugid & "," & _
                Name & "," & Dosage & "," & PackageSize & "," & NDC & "," & _
                Schedule & "," & AWP & "," & Cost & "," & GCN & "," & Strength & "," & Generic & ")"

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
