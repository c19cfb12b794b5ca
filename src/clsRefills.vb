Option Strict Off
Option Explicit On
Imports System.Data.SqlClient
Imports System.IO
''' <summary>
''' Reads fixed-width lines from REFILL.txt in the startup folder and matches each one to exactly
''' one row of the RX data set passed in through RXs. It looks up patient, doctor, drug and
''' insurance values for the line and inserts one RXINFO row per line, after first deleting every
''' existing RXINFO row.
''' </summary>
Public Class clsRefills
	
	''' <summary>
	''' Raised with "Empty RXINFO table" before the delete and with "RXINFO n%" after each line;
	''' handlers run on the importing thread before the next line is read.
	''' </summary>
	Public Event percentDone(ByVal strPercent As String)
	
	'RECORD OBJECTS FOR IMPORTING DATA
	Private srRecord As StreamReader
	
	'SQL PARAMETERS
	Private cmdLORRALOR As New SqlCommand
	
	'CLASSES
	Private clsDrug As New clsDrug
	Private clsPatient As New clsPatient
	Private clsDoctor As New clsDoctor
	''' <summary>
	''' These lookup objects are created once per instance and reused for every line of every
	''' import.
	''' </summary>
	Private clsInsurance As New clsInsurance
	
	'COUNTERS
	Private nAdded As Long
	''' <summary>
	''' Both counters are reset at the start of importRecords and reported by formatResults.
	''' </summary>
	Private nFailed As Long
	
	'DATA TABLE
	Private Const TABLE As String = "RXINFO"
	
	'RX DATA SET, BUILT BY clsRX FROM RX.txt
    Private dsRXs As dsRXs
	
	Public WriteOnly Property RXs() As DataSet
        Set(ByVal Value As DataSet)
            ' With Option Strict Off, the DataSet is converted to the typed dsRXs here, so a data
            ' set of another type throws on assignment. If RXs is never set, each line throws
            ' inside addRecord and is counted as failed.
            dsRXs = Value
        End Set
	End Property
	
	'SOURCE DESTINATION OF FILE
	Private m_strFile As String = Application.StartupPath & "\REFILL.txt"
	
	''' <summary>
	''' If the file cannot be opened, RXINFO is left untouched and the result reports Added="0"
	''' Failed="0". Otherwise the table is emptied before any line is read.
	''' </summary>
	Public Function importRecords() As System.Xml.XmlNode
		nAdded = 0 : nFailed = 0
		Try
			
			'ONLY CONTINUE IF THE FILE IS OPEN
			If openFile() Then
				
				'FIRST EMPTY RECORDS
				emptyRecords()
				
				'THEN ADD NEW RECORDS
				doImport()
				srRecord.Close()
				
			End If
			
		Catch excpt As System.Exception
			
		End Try
		
		'CLEAN UP
		srRecord = Nothing
		' A fresh command drops the previous connection, text and parameters, so the next import
		' starts clean.
		cmdLORRALOR = New SqlCommand
		
		'RETURN XML NODE OF RESULTS
		importRecords = formatResults()
		
	End Function
	
	''' <summary>
	''' Reports a missing or unreadable file as False instead of throwing, so importRecords can skip
	''' the delete.
	''' </summary>
	Private Function openFile() As Boolean
		Try
			
			'OPEN INPUT STREAM
			srRecord = New StreamReader(m_strFile)
			
			'SUCCESS
			openFile = True
			
		Catch excpt As System.Exception
			
			'FAILURE
			openFile = False
			
		End Try
	End Function
	
	''' <summary>
	''' The body runs before EndOfStream is tested, so an empty file still calls addRecord once with
	''' Nothing. That throws inside addRecord and reports one failed line.
	''' </summary>
	Private Function doImport() As Boolean
		Try
			
			'BEGIN ADDING RECORDS
			Do
				
				'TEST IF ONE WAS ADDED OR NOT
				If addRecord(srRecord.ReadLine()) Then
					nAdded = nAdded + 1
				Else
					' Short or blank lines, unmatched RX numbers and failed inserts all land here,
					' so each line read is counted exactly once.
					nFailed = nFailed + 1
				End If
				
				'CALC PERCENT DONE
				Dim nPercentDone As Integer
                ' Position is the underlying stream's byte offset, which advances by whole
                ' buffered reads rather than by line. For example, if the first read pulls 2,000
                ' of 10,000 bytes, the progress shows 20% after the first line.
                nPercentDone = CInt((srRecord.BaseStream.Position / srRecord.BaseStream.Length) * 100)
				RaiseEvent percentDone("RXINFO " & nPercentDone.ToString & "%")
				' Lets the UI repaint the progress between lines; other queued UI events can also
				' run mid-import.
				Application.DoEvents()
			Loop Until srRecord.EndOfStream
		Catch excpt As System.Exception
		End Try
	End Function
	
	''' <summary>
	''' Builds RXINFOImport with a single Results child; for example, 120 added and 3 failed gives
	''' Added="120" Failed="3".
	''' </summary>
	Private Function formatResults() As System.Xml.XmlNode
		'DECLARE OBJECTS
		Dim objXMLDoc As System.Xml.XmlDocument
		Dim objXMLAttr As System.Xml.XmlAttribute
		Dim objXMLRoot As System.Xml.XmlElement
		Dim objXMLChild As System.Xml.XmlElement
		
		'CREATE THE XML DOCUMENT
		objXMLDoc = New System.Xml.XmlDocument
		
		'MAKE ROOT NODE
		objXMLRoot = objXMLDoc.CreateNode(System.Xml.XmlNodeType.Element, "", "RXINFOImport", "")
		
		'MAKE CHILD NODE AND ITS ATTRIBUTES
		objXMLChild = objXMLDoc.CreateNode(System.Xml.XmlNodeType.Element, "", "Results", "")
		
		'SET ATTRIBUTES FOR THE CHILD
		objXMLAttr = objXMLDoc.CreateAttribute("Added")
		objXMLAttr.Value = CStr(nAdded)
		objXMLChild.Attributes.Append(objXMLAttr)
		objXMLAttr = objXMLDoc.CreateAttribute("Failed")
		objXMLAttr.Value = CStr(nFailed)
		objXMLChild.Attributes.Append(objXMLAttr)
		
		'ADD THE CHILD NODE UNDER THE ROOT
		objXMLRoot.AppendChild(objXMLChild)
		
		'RETURN THE RESULTS
		objXMLDoc.AppendChild(objXMLRoot)
		' The root is the document's only child, so FirstChild is the RXINFOImport element.
		formatResults = objXMLDoc.FirstChild
		
	End Function
	
	Private Sub emptyRecords()
		'EMPTY THE CURRENT TABLE
		Dim strSQL As String
		' Any error here, such as a failed connection, is ignored and the import goes on to insert
		' into the table as it is.
		Try
			RaiseEvent percentDone("Empty " & TABLE & " table")
			Application.DoEvents()
			strSQL = "DELETE FROM " & _
					 "[" & TABLE & "]"
			With cmdLORRALOR
				' connectSQL is called again each time a command runs.
				.Connection = connectSQL()
				.CommandType = CommandType.Text
				.CommandText = strSQL
				.ExecuteNonQuery()
			End With
		Catch excpt As System.Exception
		End Try
	End Sub
	
	''' <summary>
	''' While ON, SQL Server accepts explicit values for RXINFO's identity column; errors are
	''' ignored, like the other commands.
	''' </summary>
	Private Sub identityInsert(ByVal blnOn As Boolean)
		'TURN INSERT ON/OFF
		Dim strSQL As String
		Try
			If blnOn Then
				strSQL = "SET IDENTITY_INSERT " & _
						 "[" & TABLE & "] ON"
			Else
				strSQL = "SET IDENTITY_INSERT " & _
						 "[" & TABLE & "] OFF"
			End If
			With cmdLORRALOR
				.Connection = connectSQL()
				.CommandType = CommandType.Text
				.CommandText = strSQL
				.ExecuteNonQuery()
			End With
		Catch excpt As System.Exception
		End Try
	End Sub
	
    ''' <summary>
    ''' Returns True only when the insert reports exactly one row. A line shorter than 119
    ''' characters makes Substring throw, and the line is counted as failed.
    ''' </summary>
    Private Function addRecord(ByVal LineRecord As String) As Boolean
		'PARSES LINE AND CREATES INSERT QUERY
		Dim nRows As Integer
		Dim drRX As DataRow
		Dim drRXs() As DataRow
		Dim strQuery As String
		Try
			'PARSE THE LINE RECORD AND FORMAT FOR SQL INSERTION
			Dim nPatId As String = StringtoNumber(LineRecord.Substring(0, 5), "9")
			Dim dInputDate As String = StringtoDate(LineRecord.Substring(5, 8), "yyyymmdd")
			Dim nRxNumber As String = StringtoNumber(LineRecord.Substring(13, 6), "9")
			Dim strRefillNumber As String = StringtoSQL(LineRecord.Substring(19, 2))
			Dim nFillNumber As String = StringtoNumber(LineRecord.Substring(21, 3), "9")
			Dim strQty As String = StringtoNumber(LineRecord.Substring(24, 11), "8.3")
			Dim dRefillDate As String = StringtoDate(LineRecord.Substring(35, 6), "yymmdd")
			Dim tRefillTime As String = StringtoTime(LineRecord.Substring(41, 4), "hhmmss")
            Dim nDrId As String = StringtoNumber(LineRecord.Substring(45, 6), "9")
            Dim cCopay As String = StringtoNumber(LineRecord.Substring(51, 5), "3.2")
            Dim nCharge As String = StringtoNumber(LineRecord.Substring(56, 5), "3.2")
            Dim cPrice As String = StringtoNumber(LineRecord.Substring(61, 7), "5.2")
			Dim nCost As String = StringtoNumber(LineRecord.Substring(68, 7), "5.2")
            Dim cCost As String = StringtoNumber(LineRecord.Substring(75, 7), "5.2")
            Dim nPrice As String = StringtoNumber(LineRecord.Substring(82, 7), "5.2")
            Dim cAwp As String = StringtoNumber(LineRecord.Substring(89, 7), "5.2")
			Dim nDrugID As String = StringtoNumber(LineRecord.Substring(96, 3), "9")
			Dim strShortDirections As String = StringtoSQL(LineRecord.Substring(99, 2))
            Dim strNDC As String = StringtoSQL(LineRecord.Substring(101, 11))

            Dim strRXCode As String = StringtoSQL(LineRecord.Substring(112, 1))
            Dim cUnitActionFlag As String = StringtoBit(LineRecord.Substring(113, 1), "Y")
            Dim cTaxable As String = StringtoBit(LineRecord.Substring(114, 1), "Y")
            Dim strSpecialPriceCode As String = StringtoSQL(LineRecord.Substring(115, 1))
            Dim strSpecialPriceCodeCost As String = StringtoSQL(LineRecord.Substring(116, 1))
            Dim strPriceFlag As String = StringtoSQL(LineRecord.Substring(117, 1))
            Dim strSigFlag As String = StringtoSQL(LineRecord.Substring(118, 1))
			
			'OTHER CRITERIA
			Dim strRefillDate As String = ""
			Dim nQTYLeft As String = ""
			Dim nDoctor As String = ""
			Dim strDoctorName As String
			Dim nDrug As String = ""
			Dim strDrugName As String = ""
			Dim strSig As String = ""
			Dim strPatientName As String
			Dim strSelect As String = ""
			
			'FIND MATCHING RX IN THE RX DATA SET
			strSelect = "rxNumber = " & nRxNumber
			
			'GET THOSE MATCHING
			drRXs = dsRXs.Tables("RXs").Select(strSelect)
			
			'TEST IF EXACTLY ONE WAS FOUND
			If (drRXs.Length = 1) Then
				
				'GET EXTRA FIELDS
				drRX = drRXs(0)
				' Zero or several RX rows with this number leave the function with False. CStr on
				' a DBNull column throws, which also fails the line.
				strRefillDate = CStr(drRX("rxLastRefill"))
				nQTYLeft = CStr(drRX("rxQTYLeft"))
				nDoctor = CStr(drRX("rxDoctor"))
				nDrug = CStr(drRX("rxDrug"))
				strSig = CStr(drRX("rxSIG"))
				
			Else
				
				'DON'T CONTINUE HERE
				Exit Function
				
			End If
			
			'CALC QTY REMAIN
			Dim rQtyRemain As Integer
			' Defaults to 0 when the division cannot be done.
			rQtyRemain = 0
			Try
                ' Computes QTYLeft / quantity as a Double, and CInt then rounds half to even. For
                ' example, 90 / 30 gives 3 and 75 / 30 = 2.5 gives 2. A zero quantity yields
                ' Infinity or NaN, CInt throws, and the value stays 0.
                rQtyRemain = CInt(CInt(nQTYLeft) / CInt(strQty))
			Catch excpt As System.Exception
			End Try
			
			'CONVERT TO STRING
			Dim strRefills As String
			' This quotient goes to the Refills column, while QtyRemain receives the raw rxQTYLeft
			' through @QtyRemain.
			strRefills = rQtyRemain.ToString
			
			'LOOK UP OTHERS
			strPatientName = clsPatient.getPatientName(nPatId)
			strDoctorName = clsDoctor.getDoctorName(nDoctor)
			Dim strDrug() As String
			' Element 0 goes to Drug and element 1 to DNDC. Date and OriginalDate both get the
			' input date, QTY and MetricQty both get the quantity, and DS gets the fill number.
			strDrug = clsDrug.getDrugNameNDC(nDrug)
			Dim strPatInsID As String = clsInsurance.getPatINS(nPatId)
			
			'NOW CONSTRUCT THEIR STRINGS FOR THE RXINFO TABLE
			strQuery = "INSERT INTO " & _
					   "[RXINFO] (" & _
					   "Number," & _
					   "RefillNumber," & _
					   "Date," & _
					   "OriginalDate," & _
					   "QTY," & _
					   "MetricQty," & _
					   "Price," & _
					   "Copay," & _
					   "QtyRemain," & _
					   "DS," & _
					   "Patient," & _
					   "PatientID," & _
					   "Doctor," & _
					   "MDID," & _
					   "PatInsID," & _
					   "SIG," & _
					   "Drug," & _
					   "DNDC," & _
					   "DrugID," & _
					   "Refills," & _
					   "Cost," & _
					   "AWP" & _
					   ") Values (" & _
					   nRxNumber & "," & _
					   strRefillNumber & "," & _
					   dInputDate & "," & _
					   dInputDate & "," & _
					   strQty & "," & _
					   strQty & "," & _
					   cPrice & "," & _
					   cCopay & "," & _
					   "@QtyRemain," & _
					   nFillNumber & "," & _
					   strPatientName & "," & _
					   nPatId & "," & _
					   strDoctorName & "," & _
					   "@MDID," & _
					   strPatInsID & "," & _
					   "@SIG," & _
					   strDrug(0) & "," & _
					   strDrug(1) & "," & _
					   "@DrugID," & _
					   strRefills & "," & _
					   nCost & "," & _
					   cAwp & _
					   ")"
			
			'ADD THE RECORD
			With cmdLORRALOR
				' Only the four values taken from the RX row are bound as parameters; every other
				' value is concatenated into the text. Clearing the parameters before and after
				' each execution stops values from carrying over to the next line.
				.Connection = connectSQL()
				.CommandType = CommandType.Text
				.CommandText = strQuery
				.Parameters.Clear()
				.Parameters.AddWithValue("@QtyRemain", nQTYLeft)
				.Parameters.AddWithValue("@MDID", nDoctor)
				.Parameters.AddWithValue("@SIG", strSig)
				.Parameters.AddWithValue("@DrugID", nDrug)
				' The row count decides success; anything other than 1 leaves the function
				' returning False.
				nRows = .ExecuteNonQuery()
				.Parameters.Clear()
			End With
			
			'SUCCESS
			If nRows = 1 Then
				
				'SUCCESS ONLY IF RECORD WAS ADDED
				addRecord = True
				
			End If
		
		Catch excpt As System.Exception
		End Try
		
	End Function
End Class
