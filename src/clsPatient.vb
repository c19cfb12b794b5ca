Option Strict On
Option Explicit On

Imports System.IO
Imports System.Data.SqlClient
Imports System.Xml

''' <summary>
''' Loads the PATIENT table from the fixed-width Patient.txt, one row per line, and links each
''' patient to its PATINS row through the clsInsurance lookup.
''' </summary>
Public Class clsPatient

    Public Event percentDone(ByVal strPercent As String)

    Private srRecord As StreamReader
    Private cmdLORRALOR As New SqlCommand
    ''' <summary>
    ''' Used only for getPatINS. PATINS must already hold the imported insurance rows; otherwise
    ''' every patient is stored with PatInsID NULL.
    ''' </summary>
    Private clsInsurance As New clsInsurance
    Private nAdded As Long, nFailed As Long
    Private Const TABLE As String = "PATIENT"
    Private m_strFile As String = Application.StartupPath & "\Patient.txt"

    ''' <summary>
    ''' Patient IDs come from the file, so IDENTITY_INSERT is on for the whole read and turned off
    ''' afterward. The table is emptied first, so each run replaces PATIENT with the file's
    ''' contents. If openFile fails, none of these steps run.
    ''' </summary>
    Public Function importRecords() As XmlNode
        nAdded = 0 : nFailed = 0
        Try
            If openFile() Then
                emptyRecords()
                identityInsert(True)
                doImport()
                srRecord.Close()
                identityInsert(False)
            End If
        Catch ex As Exception
        End Try
        srRecord = Nothing
        cmdLORRALOR = New SqlCommand
        Return formatResults()
    End Function

#Region "Public Functions"

    ''' <summary>
    ''' Returns the name already passed through StringtoSQL, or 'No Patient' with its own quotes, so
    ''' either result can be concatenated into SQL. Errors are not caught here.
    ''' </summary>
    Public Function getPatientName(ByVal PatientID As Integer) As String
        '
        ' Created: 2012.05.19
        '
        ' Purpose: Returns name of patient from PATIENT table
        '
        Dim rdr As SqlDataReader, strSQL As String, strPatientName As String
        ' Joins the two name columns with one space; for example, Ann and Lee give Ann Lee.
        strSQL = "SELECT (FirstName + ' ' + LastName) as PatientName FROM [PATIENT] WHERE PatientID = " & PatientID.ToString
        With cmdLORRALOR
            .Connection = clsGlobals.connectSQL
            .CommandType = CommandType.Text
            .CommandText = strSQL
            ' CloseConnection makes closing rdr also close the connection.
            rdr = .ExecuteReader(CommandBehavior.CloseConnection)
        End With
        If rdr.HasRows Then
            rdr.Read()
            strPatientName = clsGlobals.StringtoSQL(CStr(rdr.Item("PatientName")))
            rdr.Close()
            Return strPatientName
        Else
            rdr.Close()
            Return "'No Patient'"
        End If
    End Function

#End Region

#Region "Private Functions"

    Private Function openFile() As Boolean
        '
        ' Created: 12/14/2007
        '
        ' Purpose: Opens patient.txt and assigns file reader
        '
        Try
            srRecord = New StreamReader(m_strFile)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Function doImport() As Boolean
        '
        ' Created: 12/14/2007
        '
        ' Purpose: Reads files and directs to add record functions
        '
        Dim strPercent As String, intPercent As Integer
        Try
            Do
                ' As in the PATINS import, an empty file still calls addRecord once, which records
                ' one failure before the percentage step ends the loop.
                If addRecord(srRecord.ReadLine) Then
                    nAdded += 1
                Else
                    nFailed += 1
                End If
                ' For example, Position 2048 of Length 8192 gives 25. The figure reflects buffered
                ' bytes, so it can lead the lines actually processed.
                intPercent = CInt(srRecord.BaseStream.Position / srRecord.BaseStream.Length * 100)
                strPercent = "PATIENT " & intPercent.ToString & "%"
                RaiseEvent percentDone(strPercent)
                Application.DoEvents()
            Loop Until srRecord.EndOfStream
        Catch ex As Exception
        End Try
    End Function

    Private Function formatResults() As XmlNode
        '
        ' Created: 12/14/2007
        '
        ' Purpose: Create XML node from results
        '
        Dim xmlDoc As New XmlDocument
        ' Builds <PATIENTImport><Results Added="n" Failed="m"/></PATIENTImport>.
        Dim xNode As XmlElement = CType(xmlDoc.CreateNode(XmlNodeType.Element, "", TABLE & "Import", ""), XmlElement)
        Dim xNode1 As XmlElement = CType(xmlDoc.CreateNode(XmlNodeType.Element, "", "Results", ""), XmlElement)
        Dim xAttr As XmlAttribute = xmlDoc.CreateAttribute("Added")
        xAttr.Value = CStr(nAdded)
        xNode1.Attributes.Append(xAttr)
        xAttr = xmlDoc.CreateAttribute("Failed")
        xAttr.Value = CStr(nFailed)
        xNode1.Attributes.Append(xAttr)
        xNode.AppendChild(xNode1)
        xmlDoc.AppendChild(xNode)
        Return xmlDoc.FirstChild
    End Function

    Private Sub emptyRecords()
        '
        ' Created: 12/14/2007
        '
        ' Purpose: Remove all records from table
        '
        Dim strSQL As String
        Try
            RaiseEvent percentDone("Empty PATIENT table")
            Application.DoEvents()
            strSQL = "DELETE FROM [PATIENT]"
            With cmdLORRALOR
                .Connection = clsGlobals.connectSQL
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .ExecuteNonQuery()
            End With
        Catch ex As Exception
        End Try
    End Sub

    Private Sub identityInsert(ByVal blnOn As Boolean)
        '
        ' Created: 12/14/2007
        '
        ' Purpose: Turn identity on or off
        ' blnOn - true = on - false = off
        '
        Dim strSQL As String
        Try
            If blnOn Then
                strSQL = "SET IDENTITY_INSERT [PATIENT] ON"
            Else
                strSQL = "SET IDENTITY_INSERT [PATIENT] OFF"
            End If
            With cmdLORRALOR
                .Connection = clsGlobals.connectSQL
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .ExecuteNonQuery()
            End With
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The last field read is at offset 392, so a line needs at least 393 characters. Shorter lines
    ''' make Substring throw, and the default False return counts them as failed.
    ''' </summary>
    Private Function addRecord(ByVal LineRecord As String) As Boolean
        '
        ' Created: 12/14/2007
        '
        ' LineRecord - string containing information from flatfile
        ' Purpose: Add record to table
        '
        Dim strPatientID As String, strFirstName As String, strLastName As String
        Dim strAddress1 As String, strAddress2 As String, strCity As String
        Dim strState As String, strTelephone As String, strBirthdate As String
        Dim strLocation As String, strEasyOpen As String, strSalutation As String
        Dim strDoNotFill As String, strNeedsLook As String
        Dim strPatientWarnings As String
        Dim strAllergiesLarge As String
        Dim strZipCode As String, strGender As String
        Dim strDeleted As String, strPatInsID As String
        Dim nAffected As Integer, strSQL As String, arrTemp() As String
        Try
            'Last Name
            ' Data Type:	A/N- 25
            arrTemp = clsGlobals.StringtoName(LineRecord.Substring(0, 25), True)
            ' StringtoName splits the 25-character name field; the array holds the last name at
            ' index 0 and the first name at index 1.
            strLastName = arrTemp(0)
            strFirstName = arrTemp(1)

            strAddress1 = clsGlobals.StringtoSQL(LineRecord.Substring(25, 25))
            strAddress2 = clsGlobals.StringtoSQL(LineRecord.Substring(50, 25))
            strCity = clsGlobals.StringtoSQL(LineRecord.Substring(75, 16))
            strState = clsGlobals.StringtoSQL(LineRecord.Substring(92, 2))
            strZipCode = clsGlobals.StringtoZip(LineRecord.Substring(95, 9))
            strEasyOpen = clsGlobals.StringtoBit(LineRecord.Substring(105, 1), "Y")
            strSalutation = clsGlobals.StringtoSQL(LineRecord.Substring(109, 2))
            strLocation = clsGlobals.StringtoSQL(LineRecord.Substring(111, 2))
            strGender = clsGlobals.StringtoSQL(LineRecord.Substring(113, 1))

            ' The birthdate here is eight characters in yyyymmdd form, unlike the six-character
            ' yymmdd date in PATEXT.txt.
            strBirthdate = clsGlobals.StringtoDate(LineRecord.Substring(114, 8), "yyyymmdd")

            strPatientID = clsGlobals.StringtoNumber(LineRecord.Substring(122, 5), "9") '5 N
            strPatInsID = clsGlobals.StringtoNumber(LineRecord.Substring(127, 5), "9") '5 N
            strTelephone = clsGlobals.StringtoPhone(LineRecord.Substring(132, 12))

            ' Five 5-character allergy fields at offsets 144, 149, 154, 159 and 164 are trimmed
            ' and joined with commas before quoting. For example, "AB   " and "C    " followed by
            ' three blank fields give AB,C,,,.
            strAllergiesLarge = clsGlobals.StringtoSQL(Trim(LineRecord.Substring(144, 5)) & "," & _
            Trim(LineRecord.Substring(149, 5)) & "," & _
            Trim(LineRecord.Substring(154, 5)) & "," & _
            Trim(LineRecord.Substring(159, 5)) & "," & _
            Trim(LineRecord.Substring(164, 5)))
            strPatientWarnings = clsGlobals.StringtoSQL(LineRecord.Substring(169, 214))

            strDeleted = clsGlobals.StringtoSQL(LineRecord.Substring(390, 1))
            strNeedsLook = clsGlobals.StringtoBit(LineRecord.Substring(391, 1), "Y")
            strDoNotFill = clsGlobals.StringtoBit(LineRecord.Substring(392, 1), "Y")

            ' PatInsID comes from the PATINS lookup and replaces the value read from offsets 127
            ' to 131. CInt throws if strPatientID is not numeric text, which makes the record
            ' count as failed.
            strPatInsID = clsInsurance.getPatINS(CInt(strPatientID))
            ' The values are preformatted SQL literals concatenated in the same order as the
            ' column list.
            strSQL = "INSERT INTO [PATIENT] " & _
            "(PatientID,LastName,FirstName,AddressLine1,AddressLine2,City,State,ZipCode,Telephone,Gender,Birthdate,AllergiesLarge,Location,EasyOpen,Deleted,PatInsID) " & _
            "Values (" & strPatientID & "," & strLastName & "," & strFirstName & "," & strAddress1 & "," & strAddress2 & "," & strCity & "," & strState & "," & _
            strZipCode & "," & strTelephone & "," & strGender & "," & strBirthdate & "," & strAllergiesLarge & "," & strLocation & "," & strEasyOpen & "," & strDeleted & "," & strPatInsID & ")"

            With cmdLORRALOR
                .Connection = clsGlobals.connectSQL
                .CommandType = CommandType.Text
                .CommandText = strSQL
                nAffected = .ExecuteNonQuery
            End With
            ' Only an insert affecting exactly one row counts as added; anything else falls
            ' through to the default False.
            If nAffected = 1 Then
                Return True
            End If

        Catch ex As Exception
        End Try
    End Function

#End Region

End Class
