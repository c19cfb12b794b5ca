''' <summary>Each import through its own class, as frmImport joins them.</summary>
Public Class ImportTests
    Inherits InputFiles

    <Fact>
    Public Sub DrugImportAddsRowsAndFailsShortLine()
        WriteInput("Drug.txt", DrugLine(7), DrugLine(8).Substring(0, 87))
        Dim xmlNode As Xml.XmlNode = New clsDrug().importRecords()
        Assert.Equal("1", Count(xmlNode, "Added"))
        Assert.Equal("1", Count(xmlNode, "Failed"))
        Dim row As DataRow = Query("SELECT Name, NDC, AWP, Cost, Generic FROM [DRUG] WHERE DrugID = @p0", "7").Rows(0)
        Assert.Equal({"AMOXICILLIN", "12345678901", "12.34", "9.99", "1"}, row.ItemArray)
    End Sub

    <Fact>
    Public Sub DoctorImportSplitsName()
        WriteInput("Doctor.txt", DoctorLine(3))
        Assert.Equal("1", Count(New clsDoctor().importRecords(), "Added"))
        Dim row As DataRow = Query("SELECT LastName, FirstName, Zip, Telephone, DEA FROM [PHYSIC] WHERE MDID = @p0", "3").Rows(0)
        Assert.Equal({"SMITH", "JOHN", "62701-1234", "(217) 555-1234", "AB1234567"}, row.ItemArray)
    End Sub

    <Fact>
    Public Sub PatientImportAddsRow()
        WriteInput("Patient.txt", PatientLine(5))
        Dim patient As New clsPatient
        Assert.Equal("1", Count(patient.importRecords(), "Added"))
        Dim row As DataRow = Query("SELECT LastName, FirstName, ZipCode, Birthdate, AllergiesLarge, Location, EasyOpen, Deleted FROM [PATIENT] WHERE PatientID = @p0", "5").Rows(0)
        Assert.Equal({"DOE", "JANE", "62702-0000", "1980-1-15", "PEN,,,,", "01", "1", "N"}, row.ItemArray)
        Assert.Equal("'JANE DOE'", patient.getPatientName(5))
    End Sub

    <Fact>
    Public Sub InsuranceImportAddsPlansAndFailsUnknownGroup()
        WriteInput("PATEXT.txt", PatextLine(5, "CRK"), PatextLine(6, "XX"))
        Dim insurance As New clsInsurance
        Dim xmlNode As Xml.XmlNode = insurance.importRecords()
        Assert.Equal("1", Count(xmlNode, "Added"))
        Assert.Equal("1", Count(xmlNode, "Failed"))
        Dim tbl As DataTable = Query("SELECT InsCode FROM [INSURANCE] ORDER BY InsID")
        Assert.Equal({"SW", "PCS", "PAD", "CRK", "ARG"}, tbl.Rows.Cast(Of DataRow)().Select(Function(r) r(0)))
        Dim row As DataRow = Query("SELECT InsID, InsCode, GroupNumber, PatInsID FROM [PATINS] WHERE PatientID = @p0", "5").Rows(0)
        Assert.Equal({"4", "CRK", "PERS1", insurance.getPatINS(5)}, row.ItemArray)
    End Sub

    <Fact>
    Public Sub SigImportReadsEveryLine()
        WriteInput("SIG.txt", SigLine(10, "TAKE ONE"), SigLine(20, "TAKE TWO"), SigLine(40, "APPLY"))
        Dim sig As New clsSIG
        Dim xmlNode As Xml.XmlNode = sig.importRecords()
        Assert.Equal("3", Count(xmlNode, "Added"))
        Assert.Equal("0", Count(xmlNode, "Failed"))
        Assert.Equal("APPLY", sig.SIGs.Tables("SIGs").Select("sigPK = 40")(0)("sigText"))
    End Sub

    <Fact>
    Public Sub RXImportJoinsSigTexts()
        WriteInput("SIG.txt", SigLine(12, "TAKE ONE"), SigLine(40, "APPLY"))
        WriteInput("RX.txt", RxLine(500001, 5, 3, 7, 12, 40), RxLine(500002, 5, 3, 7, 99))
        Dim sig As New clsSIG
        sig.importRecords()
        Dim rx As New clsRX
        rx.SIGs = sig.SIGs
        Assert.Equal("2", Count(rx.importRecords(), "Added"))
        Dim row As DataRow = rx.RXs.Tables("RXs").Select("rxNumber = 500001")(0)
        Assert.Equal("TAKE ONE" & vbCrLf & "APPLY" & vbCrLf, row("rxSig"))
        Assert.Equal(30.0, row("rxQTYLeft"))
        Assert.Equal("", rx.RXs.Tables("RXs").Select("rxNumber = 500002")(0)("rxSig"))
    End Sub

    <Fact>
    Public Sub RefillImportReadsNamesBackAndFailsUnknownRX()
        WriteInput("Drug.txt", DrugLine(7))
        WriteInput("Doctor.txt", DoctorLine(3))
        WriteInput("Patient.txt", PatientLine(5))
        WriteInput("PATEXT.txt", PatextLine(5, "SW"))
        WriteInput("SIG.txt", SigLine(40, "APPLY"))
        WriteInput("RX.txt", RxLine(500001, 5, 3, 7, 40))
        WriteInput("REFILL.txt", RefillLine(500001, 5), RefillLine(999999, 5))
        Call New clsDrug().importRecords()
        Call New clsDoctor().importRecords()
        Call New clsPatient().importRecords()
        Call New clsInsurance().importRecords()
        Dim sig As New clsSIG
        sig.importRecords()
        Dim rx As New clsRX
        rx.SIGs = sig.SIGs
        rx.importRecords()
        Dim refills As New clsRefills
        refills.RXs = rx.RXs
        Dim xmlNode As Xml.XmlNode = refills.importRecords()
        Assert.Equal("1", Count(xmlNode, "Added"))
        Assert.Equal("1", Count(xmlNode, "Failed"))

        Dim strPatInsID As String = CStr(Query("SELECT PatInsID FROM [PATINS] WHERE PatientID = @p0", "5").Rows(0)(0))
        Dim row As DataRow = Query("SELECT Patient, Doctor, Drug, DNDC, PatInsID, SIG, QtyRemain, Refills, Copay, AWP FROM [RXINFO] WHERE Number = @p0", "500001").Rows(0)
        Assert.Equal({"JANE DOE", "JOHN SMITH", "AMOXICILLIN 500MG CAP", "12345678901", strPatInsID, "APPLY" & vbCrLf, "30", "3", "5", "12"}, row.ItemArray)
    End Sub

End Class
