' Loads fixed-width prescription lines from RX.txt into a fresh dsRXs data set, replacing each SIG
' number on a line with that SIG's text from a dsSIG set handed in through SIGs. importRecords
' drives the run: openFile, then emptyRecords to create the new set, then doImport, which feeds
' each line to addRecord and raises percentDone as it goes, and finally formatResults, which
' reports the counts as XML. SIGs must be set before importing, because addRecord reads dsSigs for
' its lookups. RXs is read afterwards to take the result.
Option Strict Off
Option Explicit On

Public Class clsRX

    ''' <summary>
    ''' Raised with a progress label such as "RX 40%", and once with "Empty RX table" before the set
    ''' is replaced.
    ''' </summary>
    Public Event percentDone(ByVal strPercent As String)

    Private srRecord As IO.StreamReader             'StreamReader that reads the records from the text file
    Private cmdLORRALOR As New SqlClient.SqlCommand      'SqlCommand object for commands against the SQL database
    Private nAdded As Long                          'This is the numer of records added to the data set
    Private nFailed As Long                         'This is the number of records not added
    Private Const TABLE As String = "RX"
    Private dsSigs As dsSIG
    Private dsRXs As dsRXs
    Private tblRXs As DataTable                    'Datatable for the RX table
    ''' <summary>
    ''' Resolved once, when the object is made, to RX.txt in the executable's folder.
    ''' </summary>
    Private m_strFile As String = System.Windows.Forms.Application.StartupPath & "\" & TABLE & ".txt"

    '--------------------------------------------------------------------------
    'This method imports records from the text file into the data set
    '--------------------------------------------------------------------------
    Public Function importRecords() As Xml.XmlNode
        ' Counts are reset first, so a file that cannot be opened reports Added and Failed as 0.
        nAdded = 0 : nFailed = 0
        Try
            If openFile() Then
                ' The set is replaced only after the file has opened; if opening fails, RXs still
                ' returns whatever the previous import left, or Nothing before any import.
                emptyRecords()
                doImport()
                srRecord.Close()
            End If
        Catch ex As Exception

        End Try
        srRecord = Nothing
        ' The command is dropped here along with the reader at the end of each run.
        cmdLORRALOR = Nothing
        ' Results are built even when the import stopped early, so the counts show how far it got.
        Return formatResults()
    End Function
    '=========================================================================
    Public WriteOnly Property SIGs() As DataSet
        Set(ByVal Value As DataSet)
            dsSigs = Value
        End Set
    End Property
    '=========================================================================
    Public ReadOnly Property RXs() As DataSet
        Get
            ' Reading this property disposes the SIG set passed in through SIGs, so it belongs
            ' after importRecords has finished its lookups.
            dsSigs.Dispose()
            Return dsRXs
        End Get
    End Property
    '=========================================================================
    Private Function openFile() As Boolean
        'Open the RX text file
        Try
            srRecord = New IO.StreamReader(m_strFile)
            Return True
        Catch ex As Exception
            ' A missing or locked file gives False, and importRecords then skips the import.
            Return False
        End Try
    End Function
    '=========================================================================
    Private Function doImport() As Boolean
        'Add RX records to the data set from the text file
        Dim nPercentDone As Integer
        Dim strRecord As String

        Try
            ' The end-of-stream test sits at the bottom, so the body runs at least once; an empty
            ' file gives Nothing from ReadLine, addRecord throws on it before its own Try, and
            ' this Catch ends the import with nothing counted.
            Do
                strRecord = srRecord.ReadLine
                If addRecord(strRecord) Then
                    nAdded = nAdded + 1
                Else
                    nFailed = nFailed + 1
                End If
                ' The base stream is read ahead in blocks, so the figure moves in steps; for
                ' example, Position 2500 of Length 10000 gives 0.25 * 100 = 25.
                nPercentDone = (srRecord.BaseStream.Position / srRecord.BaseStream.Length) * 100
                RaiseEvent percentDone(TABLE & " " & nPercentDone.ToString & "%")
                ' Processes pending window messages so the progress shows while this loop holds
                ' the thread.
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

        ' The result is an RXImport element holding one Results element with Added and Failed
        ' attributes, for example Added="120" Failed="3".
        xmlTopNode = xmlDoc.CreateNode(Xml.XmlNodeType.Element, "", "RXImport", "")
        xmlResults = xmlDoc.CreateNode(Xml.XmlNodeType.Element, "", "Results", "")

        xmlAttribute = xmlDoc.CreateAttribute("Added")
        ' Option Strict Off lets the Long count convert to the attribute's string value.
        xmlAttribute.Value = nAdded
        xmlResults.Attributes.Append(xmlAttribute)

        xmlAttribute = xmlDoc.CreateAttribute("Failed")
        xmlAttribute.Value = nFailed
        xmlResults.Attributes.Append(xmlAttribute)
        xmlTopNode.AppendChild(xmlResults)
        xmlDoc.AppendChild(xmlTopNode)

        ' The top node is the document's only child, so FirstChild is the RXImport element.
        Return xmlDoc.FirstChild
    End Function
    '=========================================================================
    Private Sub emptyRecords()
        'Empty the RX table

        Try
            RaiseEvent percentDone("Empty RX table")
            System.Windows.Forms.Application.DoEvents()
            ' A new typed set replaces the old one rather than clearing its rows, so a set taken
            ' earlier through RXs keeps its own data.
            dsRXs = New dsRXs
            tblRXs = dsRXs.Tables("RXs")
        Catch ex As Exception

        End Try

    End Sub
    '=========================================================================
    Private Sub identityInsert(ByVal blnOn As Boolean)
        'Turn on or off the identity insertion
        Dim strSQL As String
        ' Sends one SET IDENTITY_INSERT statement for the RX table over the connection from
        ' connectSQL; an exception is caught and the call simply returns.
        Try
            If blnOn Then
                strSQL = "SET IDENTITY_INSERT [RX] ON"
            Else
                strSQL = "SET IDENTITY_INSERT [RX] OFF"
            End If
            With cmdLORRALOR
                .Connection = connectSQL()
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .ExecuteNonQuery()
            End With
        Catch ex As Exception

        End Try
    End Sub
    '=========================================================================
    Private Function addRecord(ByVal LineRecord As String) As Boolean
        ' This line sits outside the Try, so a Nothing line, or one longer than Short allows,
        ' throws to doImport instead of returning False.
        Dim intLen As Short = LineRecord.Length
        Dim drRX As DataRow
        Dim drSig As DataRow
        Dim drSigs As DataRow()

        Try
            Dim intPatient As String
            Dim intRXNumber As String
            Dim strLastRefill As String
            Dim strQTYLeft As String
            Dim intDoctor As String
            Dim nDrug As String
            Dim anSIG(5) As Integer
            Dim strPS As String
            Dim strSig As String
            Dim strSelect As String
            Dim nIndex As Integer

            ' Fixed columns: patient 0-4, RX number 5-10, last refill 11-12, quantity left 13-23,
            ' doctor 24-28, drug 29-33, five 7-character SIG numbers from 34, and PS 69-71. A line
            ' shorter than 72 characters throws in Substring and counts as failed.
            intPatient = StringtoNumber(LineRecord.Substring(0, 5), "9")
            intRXNumber = StringtoNumber(LineRecord.Substring(5, 6), "9")
            strLastRefill = StringtoNumber(LineRecord.Substring(11, 2), "9")
            strQTYLeft = StringtoNumber(LineRecord.Substring(13, 11), "8.3")
            intDoctor = StringtoNumber(LineRecord.Substring(24, 5), "9")
            nDrug = StringtoNumber(LineRecord.Substring(29, 5), "9")
            anSIG(0) = StringtoNumber(LineRecord.Substring(34, 7), "9")
            anSIG(1) = StringtoNumber(LineRecord.Substring(41, 7), "9")
            anSIG(2) = StringtoNumber(LineRecord.Substring(48, 7), "9")
            anSIG(3) = StringtoNumber(LineRecord.Substring(55, 7), "9")
            anSIG(4) = StringtoNumber(LineRecord.Substring(62, 7), "9")
            strPS = StringtoString(LineRecord.Substring(69, 3))
            strSig = ""
            'Add the SIGs
            For nIndex = 0 To 4
                ' A slot of zero or less is skipped without a lookup.
                If anSIG(nIndex) > 0 Then
                    strSelect = "sigPK = " & anSIG(nIndex).ToString
                    ' The filter is built from an Integer, so it is always a plain number
                    ' comparison, for example sigPK = 12.
                    drSigs = Me.dsSigs.Tables("SIGS").Select(strSelect)
                    ' Only a single match supplies text. No match or several matches add nothing.
                    If drSigs.Length = 1 Then
                        drSig = drSigs(0)
                        ' Each slot's text is a line of its own, in slot order. For example, slots
                        ' 12, 0, 40 give the text of SIG 12, CR LF, the text of SIG 40, CR LF.
                        strSig = strSig & drSig("sigText") + vbCrLf
                    End If
                End If
            Next

            ' Values go into the row as strings and the typed table converts them to its column
            ' types; a value it cannot convert, or a row its constraints reject, throws, and the
            ' line counts as failed.
            drRX = tblRXs.NewRow()
            drRX("rxPatient") = intPatient
            drRX("rxNumber") = intRXNumber
            drRX("rxLastRefill") = strLastRefill
            drRX("rxQTYLeft") = strQTYLeft
            drRX("rxDoctor") = intDoctor
            drRX("rxDrug") = nDrug
            drRX("rxSig") = strSig
            drRX("rxPS") = strPS
            tblRXs.Rows.Add(drRX)

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
