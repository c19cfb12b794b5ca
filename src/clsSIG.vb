' Loads fixed-width SIG lines from SIG.txt into a new dsSIG data set, which clsRX later searches
' by sigPK to turn SIG numbers into text. importRecords opens the file, replaces the set in
' emptyRecords, lets doImport pass each line to addRecord while raising percentDone, and returns
' the added and failed counts as XML from formatResults. The set is read through SIGs after the
' import.
Option Strict Off
Option Explicit On

Public Class clsSIG

    ''' <summary>
    ''' Reports progress such as "SIG 40%", and "Empty SIG table" before the set is replaced.
    ''' </summary>
    Public Event percentDone(ByVal strPercent As String)

    Private srRecord As IO.StreamReader             'StreamReader that reads the records from the text file
    Private nAdded As Long                          'This is the numer of records added to the data set
    Private nFailed As Long                         'This is the number of records not added
    Private Const TABLE As String = "SIG"
    Private dsSIGs As dsSIG
    Private tblSIGs As DataTable                    'Datatable for the SIG table
    ''' <summary>
    ''' SIG.txt in the executable's folder, fixed when the object is made.
    ''' </summary>
    Private m_strFile As String = System.Windows.Forms.Application.StartupPath & "\" & TABLE & ".txt"
    '--------------------------------------------------------------------------
    'This method imports records from the text file into the data set
    '--------------------------------------------------------------------------
    Public Function importRecords() As Xml.XmlNode
        ' Reset on each run so a failed open reports 0 added and 0 failed.
        nAdded = 0 : nFailed = 0
        Try
            If openFile() Then
                ' The set is replaced only after a successful open; otherwise SIGs keeps the
                ' previous set, or Nothing before the first import.
                emptyRecords()
                doImport()
                srRecord.Close()
            End If
        Catch ex As Exception

        End Try
        srRecord = Nothing
        Return formatResults()
    End Function
    '=========================================================================
    Public ReadOnly Property SIGs() As DataSet
        Get
            ' Returns the object the last import filled; a later import swaps in a new set rather
            ' than changing this one.
            Return dsSIGs
        End Get
    End Property
    '=========================================================================
    Private Function openFile() As Boolean
        'Open the SIG text file
        Try
            srRecord = New IO.StreamReader(m_strFile)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    '=========================================================================
    Private Function doImport() As Boolean
        'Add SIG records to the data set from the text file
        Dim nPercentDone As Integer
        Dim strRecord As String

        Try
            ' Runs at least once; an empty file gives Nothing from ReadLine, which addRecord
            ' counts as one failure, and then 0 / 0 for the percentage throws into this Catch.
            Do
                strRecord = srRecord.ReadLine
                If addRecord(strRecord) Then
                    nAdded = nAdded + 1
                Else
                    nFailed = nFailed + 1
                End If
                ' Positions come from the read-ahead base stream, so the value climbs in steps;
                ' Position 7500 of Length 10000 gives 75.
                nPercentDone = (srRecord.BaseStream.Position / srRecord.BaseStream.Length) * 100
                RaiseEvent percentDone(TABLE & " " & nPercentDone.ToString & "%")
                System.Windows.Forms.Application.DoEvents()
                If srRecord.EndOfStream Then Exit Do
            Loop
        Catch ex As Exception

        End Try
    End Function
    '=========================================================================
    Private Function formatResults() As System.Xml.XmlNode
        'Format an XML string with the results of the import
        Dim xmlTopNode As Xml.XmlElement
        Dim xmlResults As Xml.XmlElement
        Dim xmlAttribute As Xml.XmlAttribute
        Dim xmlDoc As New Xml.XmlDocument

        ' Produces a SIGImport element with one Results child carrying Added and Failed.
        xmlTopNode = xmlDoc.CreateNode(Xml.XmlNodeType.Element, "", "SIGImport", "")
        xmlResults = xmlDoc.CreateNode(Xml.XmlNodeType.Element, "", "Results", "")

        xmlAttribute = xmlDoc.CreateAttribute("Added")
        xmlAttribute.Value = nAdded
        xmlResults.Attributes.Append(xmlAttribute)

        xmlAttribute = xmlDoc.CreateAttribute("Failed")
        xmlAttribute.Value = nFailed
        xmlResults.Attributes.Append(xmlAttribute)
        xmlTopNode.AppendChild(xmlResults)
        xmlDoc.AppendChild(xmlTopNode)

        ' FirstChild is the SIGImport element, the document's only child.
        Return xmlDoc.FirstChild
    End Function
    '=========================================================================
    Private Sub emptyRecords()
        'Empty the SIG table

        Try
            RaiseEvent percentDone("Empty SIG table")
            System.Windows.Forms.Application.DoEvents()
            ' A new typed set replaces the old one instead of clearing its rows.
            dsSIGs = New dsSIG
            tblSIGs = dsSIGs.Tables("SIGs")
        Catch ex As Exception

        End Try

    End Sub
    '=========================================================================
    Private Function addRecord(ByVal LineRecord As String) As Boolean
        Dim drSIG As DataRow
        Dim nPKSIG As String

        Try
            Dim strSIGText As String
            Dim strSIGCode As String
            Dim strSIGDose As String
            Dim strSIGDays As String

            ' Fixed columns: text 0-125, key 126-132, code 133-140, dose 141-145, days 146-150. A
            ' line under 151 characters throws in Substring and is counted as failed.
            strSIGText = StringtoString(LineRecord.Substring(0, 126))
            nPKSIG = StringtoNumber(LineRecord.Substring(126, 7), "9")
            strSIGCode = StringtoString(LineRecord.Substring(133, 8))
            strSIGDose = StringtoNumber(LineRecord.Substring(141, 5), "9")
            strSIGDays = StringtoNumber(LineRecord.Substring(146, 5), "9")

            drSIG = tblSIGs.NewRow
            ' sigPK is the key clsRX filters on; a value the typed table cannot convert, or a row
            ' its constraints reject, throws, and the line counts as failed.
            drSIG("sigPK") = nPKSIG
            drSIG("sigText") = strSIGText
            drSIG("sigCode") = strSIGCode
            drSIG("sigDose") = strSIGDose
            drSIG("sigDays") = strSIGDays
            tblSIGs.Rows.Add(drSIG)

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
