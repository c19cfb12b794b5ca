Option Strict On
Option Explicit On

Imports System.IO
Imports System.Data.SqlClient
Imports System.Xml

''' <summary>
''' Rebuilds insurance data in stages. importRecords clears PATINS and recreates five fixed
''' INSURANCE rows. It then turns each line of PATEXT.txt into one PATINS row and reports the added
''' and failed counts as XML.
''' </summary>
Public Class clsInsurance

    ''' <summary>
    ''' Raised with progress text: either a stage label or the table name followed by a percentage.
    ''' Each raise is followed by Application.DoEvents so a Windows Forms handler can repaint during
    ''' a long import.
    ''' </summary>
    Public Event percentDone(ByVal strPercent As String)

    Private srRecord As StreamReader
    ''' <summary>
    ''' One command object is reused by every database call in this class. Each method resets
    ''' Connection, CommandType and CommandText before executing, and importRecords replaces the
    ''' object with a new SqlCommand when an import ends.
    ''' </summary>
    Private cmdLORRALOR As New SqlCommand
    ''' <summary>
    ''' Reset at the start of each import and written into the Added and Failed attributes by
    ''' formatResults.
    ''' </summary>
    Private nAdded As Long, nFailed As Long
    Private Const TABLE As String = "PATINS"
    Private m_strFile As String = Application.StartupPath & "\PATEXT.txt"

    ''' <summary>
    ''' The order matters: PATINS is emptied and the INSURANCE rows with IDs 1 to 5 are recreated
    ''' before any line is read, because addRecord maps group codes onto those IDs. If the file
    ''' cannot be opened, none of these steps run and the result reports Added="0" Failed="0".
    ''' </summary>
    Public Function importRecords() As XmlNode
        nAdded = 0 : nFailed = 0
        Try
            If openFile() Then
                emptyRecords()
                insertINSPlans()
                doImport()
                srRecord.Close()
            End If
        Catch ex As Exception
        End Try
        ' Dropping the reader and replacing the command leaves the object ready for another
        ' importRecords call.
        srRecord = Nothing
        cmdLORRALOR = New SqlCommand
        Return formatResults()
    End Function

#Region "Public Functions"

    ''' <summary>
    ''' The query appends the integer ID directly, so no quoting is needed. The result is meant for
    ''' concatenation into SQL: either the PatInsID of the first row read, formatted by
    ''' StringtoNumber, or the literal text NULL when the patient has no PATINS row. Errors here are
    ''' not caught and reach the caller.
    ''' </summary>
    Public Function getPatINS(ByVal PatientID As Integer) As String
        '
        ' Created: 12/17/2007
        '
        ' Purpose: Returns ID for patient in PATINS table
        '
        Dim rdr As SqlDataReader, strSQL As String, strPatInsID As String
        strSQL = "SELECT PatInsID FROM [PATINS] WHERE PatientID = " & PatientID.ToString
        With cmdLORRALOR
            .Connection = clsGlobals.connectSQL
            .CommandType = CommandType.Text
            .CommandText = strSQL
            ' CloseConnection makes rdr.Close also close the connection, which is why both
            ' branches close the reader before returning.
            rdr = .ExecuteReader(CommandBehavior.CloseConnection)
        End With
        If rdr.HasRows Then
            rdr.Read()
            strPatInsID = clsGlobals.StringtoNumber(CStr(rdr.Item("PatInsID")), "9")
            rdr.Close()
            Return strPatInsID
        Else
            rdr.Close()
            Return "NULL"
        End If
    End Function

#End Region

#Region "Private Functions"

    Private Function openFile() As Boolean
        '
        ' Created: 12/17/2007
        '
        ' Purpose: Opens patext.txt and assigns file reader
        '
        Try
            ' The StreamReader constructor throws if the file is missing or cannot be opened. The
            ' catch turns that into False, so importRecords skips the whole import.
            srRecord = New StreamReader(m_strFile)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Function doImport() As Boolean
        '
        ' Created: 12/17/2007
        '
        ' Purpose: Reads files and directs to add record functions
        '
        Dim strPercent As String, intPercent As Integer
        Try
            ' The body runs before EndOfStream is checked, so ReadLine is always called at least
            ' once. On an empty file, ReadLine returns Nothing, addRecord fails on it, nFailed
            ' becomes 1, and then the percentage divides 0 by 0, CInt throws on NaN, and the catch
            ' ends the loop.
            Do
                If addRecord(srRecord.ReadLine) Then
                    nAdded += 1
                Else
                    nFailed += 1
                End If
                ' Position counts what the reader has buffered from the file, not what ReadLine
                ' has consumed, so the figure can run ahead of the lines processed. For example,
                ' Position 1024 of Length 4096 gives 25. CInt rounds half to even, so 12.5 shows
                ' as 12.
                intPercent = CInt(srRecord.BaseStream.Position / srRecord.BaseStream.Length * 100)
                strPercent = "PATINS " & intPercent.ToString & "%"
                RaiseEvent percentDone(strPercent)
                Application.DoEvents()
            Loop Until srRecord.EndOfStream
        Catch ex As Exception
        End Try
    End Function

    Private Function formatResults() As XmlNode
        '
        ' Created: 12/17/2007
        '
        ' Purpose: Create XML node from results
        '
        Dim xmlDoc As New XmlDocument
        ' Builds <PATINSImport><Results Added="n" Failed="m"/></PATINSImport>; for 120 added and 3
        ' failed, the attributes read Added="120" Failed="3".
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
        ' The root element is the document's only child, so FirstChild returns it.
        Return xmlDoc.FirstChild
    End Function

    ''' <summary>
    ''' Deletes every INSURANCE row and reinserts five plans with explicit InsID values 1 to 5, the
    ''' same IDs addRecord assigns by group code. IDENTITY_INSERT is switched on around the inserts
    ''' because SQL Server accepts explicit identity values only while it is on.
    ''' </summary>
    Private Function insertINSPlans() As Boolean
        '
        ' Created: 12/18/2007
        '
        ' Purpose: Creates insurance plans
        '
        Dim strSQL(7) As String, nCount As Integer, nAffected As Integer
        RaiseEvent percentDone("Adding Insurances")
        Application.DoEvents()
        strSQL(0) = "DELETE FROM [INSURANCE] " & vbCrLf
        strSQL(1) = "SET IDENTITY_INSERT [INSURANCE] ON " & vbCrLf
        strSQL(2) = "INSERT INTO [INSURANCE] (InsID, InsCode, NAME, Address, City, State, Zip, Phone, Fax, Notes, Contact, Fee, FeePS, Copay, CopayPS, GenericFee, GenericCopay, GenCopayPS, DaysSupply, Basis, Form, ID, Invoice, UandC, PatCopay, DoctorID, OnLineLimit, OnLinePhone, Device, ModemSpeed, DB, SB, Parity, BIN, ProcNumb, BrandPT, GenericPT, OnLine, Internet, ClaimFields, VendorID) " & vbCrLf & _
            "VALUES " & vbCrLf & "(1,'SW','South West Medical Group',NULL,NULL,NULL,'00000-0000','(000) 000-0000','(000) 000-0000',NULL,NULL,5,NULL,0,0,NULL,0,0,0,NULL,NULL,NULL,NULL,0,NULL,NULL,0,'(000) 000-0000','ONE','NULL','8','1','N',NULL,NULL,0,0,0,1,NULL,NULL) "
        strSQL(3) = "INSERT [INSURANCE](InsID, InsCode, NAME, Address, City, State, Zip, Phone, Fax, Notes, Contact, Fee, FeePS, Copay, CopayPS, GenericFee, GenericCopay, GenCopayPS, DaysSupply, Basis, Form, ID, Invoice, UandC, PatCopay, DoctorID, OnLineLimit, OnLinePhone, Device, ModemSpeed, DB, SB, Parity, BIN, ProcNumb, BrandPT, GenericPT, OnLine, Internet, ClaimFields, VendorID) " & vbCrLf & _
            "VALUES " & vbCrLf & "(2,'PCS','PCS',NULL,NULL,NULL,'00000-00','(800) 345-5413','(000) 000-0000','CARRIER: OL ENVOY(BIN)PBM:    PCS()VERSION: 32,3A',NULL,5,NULL,0,0,NULL,0,0,1,NULL,'3A','564654321',NULL,1,NULL,'DEA',1,'(000) 000-0000','ONE','NULL','8','1','N','610415','VENDOR ID',0,0,1,1,NULL,NULL) " & vbCrLf
        strSQL(4) = "INSERT INTO [INSURANCE] (InsID, InsCode, NAME, Address, City, State, Zip, Phone, Fax, Notes, Contact, Fee, FeePS, Copay, CopayPS, GenericFee, GenericCopay, GenCopayPS, DaysSupply, Basis, Form, ID, Invoice, UandC, PatCopay, DoctorID, OnLineLimit, OnLinePhone, Device, ModemSpeed, DB, SB, Parity, BIN, ProcNumb, BrandPT, GenericPT, OnLine, Internet, ClaimFields, VendorID) " & vbCrLf & _
            "VALUES " & vbCrLf & "(3,'PAD','PAID PRESCRIPTIONS',NULL,NULL,NULL,'00000-0000','(800) 922-1557','(000) 000-0000','CARRIER: P1 ENVOY(BIN)PBM:    PAID(PRESCRIPTIONS) VERSION: 32,3A',NULL,5,NULL,0,0,NULL,0,0,1,NULL,'3A','564654321',NULL,1,NULL,'DEA',1,'(000) 000-0000','ONE','NULL','8','1','N','610014','VENDOR ID',0,0,1,1,NULL,NULL) " & vbCrLf
        strSQL(5) = "INSERT INTO [INSURANCE] (InsID, InsCode, NAME, Address, City, State, Zip, Phone, Fax, Notes, Contact, Fee, FeePS, Copay, CopayPS, GenericFee, GenericCopay, GenCopayPS, DaysSupply, Basis, Form, ID, Invoice, UandC, PatCopay, DoctorID, OnLineLimit, OnLinePhone, Device, ModemSpeed, DB, SB, Parity, BIN, ProcNumb, BrandPT, GenericPT, OnLine, Internet, ClaimFields, VendorID) " & vbCrLf & _
            "VALUES " & vbCrLf & "(4,'CRK','CAREMARK SUPER CARRIER',NULL,NULL,NULL,'00000-0000','(800) 421-2342','(000) 000-0000','CARRIER: P* ENVOY(BIN) PBM:    CAREMARK() VERSION: 01,3A',NULL,5,NULL,0,0,NULL,0,0,1,NULL,'3A','564654321',NULL,1,NULL,'DEA',1,'(000) 000-0000','ONE','NULL','8','1','N','610029','CRK',0,0,1,1,NULL,NULL) " & vbCrLf
        strSQL(6) = "INSERT INTO [INSURANCE](InsID, InsCode, NAME, Address, City, State, Zip, Phone, Fax, Notes, Contact, Fee, FeePS, Copay, CopayPS, GenericFee, GenericCopay, GenCopayPS, DaysSupply, Basis, Form, ID, Invoice, UandC, PatCopay, DoctorID, OnLineLimit, OnLinePhone, Device, ModemSpeed, DB, SB, Parity, BIN, ProcNumb, BrandPT, GenericPT, OnLine, Internet, ClaimFields, VendorID) " & vbCrLf & _
            "VALUES " & vbCrLf & "(5,'ARG','DUMMY FED FOR ARGUS',NULL,NULL,NULL,'00000-0000','(800) 522-7487','(000) 000-0000','CARRIER: $R ENVOY(BIN) PBM:    M(PLAN) VERSION: 32,3A,3B,3C',NULL,5,NULL,0,0,NULL,0,0,1,NULL,'3A','564654321',NULL,1,NULL,'DEA',1,'(000) 000-0000','ONE','NULL','8','1','N','600428','01300001',0,0,1,1,NULL,NULL) " & vbCrLf
        strSQL(7) = "SET IDENTITY_INSERT [INSURANCE] OFF" & vbCrLf
        Try
            With cmdLORRALOR
                .Connection = clsGlobals.connectSQL
                .CommandType = CommandType.Text
                ' The eight statements run in array order on the one command. An exception stops
                ' the loop at that statement, so the later ones, including the final OFF, are not
                ' run.
                For nCount = 0 To 7
                    .CommandText = strSQL(nCount)
                    nAffected = .ExecuteNonQuery
                Next
            End With
        Catch ex As Exception
        End Try
        ' nAffected holds the count returned by the last statement that executed.
        If nAffected = 1 Then
            Return True
        End If
    End Function

    ''' <summary>
    ''' Runs before any line is read, so each import replaces the contents of PATINS rather than
    ''' adding to them.
    ''' </summary>
    Private Sub emptyRecords()
        '
        ' Created: 12/17/2007
        '
        ' Purpose: Remove all records from table
        '
        Dim strSQL As String
        Try
            RaiseEvent percentDone("Empty PATINS table")
            Application.DoEvents()
            strSQL = "DELETE FROM [PATINS]"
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
        ' Created: 12/17/2007
        '
        ' Purpose: Turn identity on or off
        ' blnOn - true = on - false = off
        '
        Dim strSQL As String
        Try
            If blnOn Then
                strSQL = "SET IDENTITY_INSERT [PATINS] ON"
            Else
                strSQL = "SET IDENTITY_INSERT [PATINS] OFF"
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
    ''' Returns True only when the INSERT affects one row. A line shorter than 124 characters makes
    ''' Substring throw, and an unknown group code exits the Try. Both leave the default False, so
    ''' doImport counts a failure.
    ''' </summary>
    Private Function addRecord(ByVal LineRecord As String) As Boolean
        '
        ' Created: 12/17/2007
        '
        ' LineRecord - string containing information from flatfile
        ' Purpose: Add record to table
        '
        Dim strSQL As String, strInsID As String, strPRFX As String
        Dim strSuf As String, strPrimBC As String, strCurrAmt As String
        Dim strsecbc As String, strtercbc As String, strBillIns As String
        Dim strdob As String, strInsCode As String, strPersNumb As String
        Dim strPatientID As String, strGRUP As String, strCarCd As String
        Dim strSecBillIns As String, strOrdNumb As String, strRemDed As String
        Dim strRemUsed As String, strCurPr As String, strCurSec As String
        Dim strSecondDOFB As String, strPrimaryDOFB As String, strSecGroup As String
        Dim strSecPerson As String, strCardID As String
        Dim nAffected As Integer
        Try
            ' Offsets are zero-based fixed columns. For example, Substring(15, 5) takes characters
            ' 15 through 19 as the patient number, and Substring(29, 6) takes a six-character
            ' yymmdd date.
            strInsCode = clsGlobals.StringtoSQL(LineRecord.Substring(0, 2))
            strCarCd = clsGlobals.StringtoSQL(LineRecord.Substring(2, 5))
            strGRUP = clsGlobals.StringtoSQL(LineRecord.Substring(7, 3))
            strPatientID = clsGlobals.StringtoNumber(LineRecord.Substring(15, 5), "9") '5 N
            strOrdNumb = clsGlobals.StringtoSQL(LineRecord.Substring(20, 1))
            strPRFX = clsGlobals.StringtoSQL(LineRecord.Substring(21, 6))
            strSuf = clsGlobals.StringtoNumber(LineRecord.Substring(27, 2), "9")
            strdob = clsGlobals.StringtoDate(LineRecord.Substring(29, 6), "yymmdd")
            strPersNumb = clsGlobals.StringtoSQL(LineRecord.Substring(35, 11))
            strPrimBC = clsGlobals.StringtoNumber(LineRecord.Substring(46, 5), "3.2")
            strsecbc = clsGlobals.StringtoNumber(LineRecord.Substring(51, 5), "3.2")
            strtercbc = clsGlobals.StringtoNumber(LineRecord.Substring(56, 5), "3.2")
            strCurrAmt = clsGlobals.StringtoNumber(LineRecord.Substring(61, 5), "3.2")
            strRemDed = clsGlobals.StringtoNumber(LineRecord.Substring(66, 5), "3.2")
            strCurPr = clsGlobals.StringtoNumber(LineRecord.Substring(71, 5), "3.2")
            strCurSec = clsGlobals.StringtoNumber(LineRecord.Substring(76, 5), "3.2")
            strRemUsed = clsGlobals.StringtoNumber(LineRecord.Substring(81, 5), "3.2")
            strCardID = clsGlobals.StringtoSQL(LineRecord.Substring(86, 20))
            strPrimaryDOFB = clsGlobals.StringtoSQL(LineRecord.Substring(106, 5))
            strSecondDOFB = clsGlobals.StringtoSQL(LineRecord.Substring(111, 3))
            strSecPerson = clsGlobals.StringtoSQL(LineRecord.Substring(114, 1))
            strSecGroup = clsGlobals.StringtoSQL(LineRecord.Substring(115, 7))
            strBillIns = clsGlobals.StringtoSQL(LineRecord.Substring(122, 1))
            strSecBillIns = clsGlobals.StringtoSQL(LineRecord.Substring(123, 1))

            ' The cases compare against single-quoted literals, so they match only when
            ' StringtoSQL returns the group code in that quoted form. Each code maps to the
            ' INSURANCE row with the same InsCode created by insertINSPlans; for example, 'PAD'
            ' maps to InsID 3.
            Select Case strGRUP

                ' Force Rx to use this Ins
                ' SOUTH WEST MEDICAL GROUP
                Case "'SW'"

                    strInsID = "1"
                    ' Force Rx to use this Ins
                    ' PCS
                Case "'PCS'"

                    strInsID = "2"
                    ' Force Rx to use this Ins
                    ' PAID
                Case "'PAD'"

                    strInsID = "3"
                    ' Force Rx to use this Ins
                    ' CAREMARK
                Case "'CRK'"

                    strInsID = "4"
                    ' Force Rx to use this Ins
                    ' DUMMY FED Argus
                Case "'ARG'"

                    strInsID = "5"

                Case Else
                    ' Skips the INSERT, so the line is counted as failed without touching the
                    ' database.
                    Exit Try
            End Select

            ' The values are already-formatted SQL literals from the clsGlobals helpers,
            ' concatenated into the statement rather than passed as parameters.
            strSQL = "INSERT INTO [PATINS] " & _
                "(InsID,PatientID,InsCode,GroupNumber,PersonNumber) " & _
                "Values (" & strInsID & "," & strPatientID & "," & strGRUP & "," & strPersNumb & "," & strSecondDOFB & ")"
            With cmdLORRALOR
                .Connection = clsGlobals.connectSQL
                .CommandType = CommandType.Text
                .CommandText = strSQL
                nAffected = .ExecuteNonQuery
            End With
            If nAffected = 1 Then
                Return True
            End If
        Catch ex As Exception
        End Try
    End Function

#End Region

End Class
