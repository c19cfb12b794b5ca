Imports System.IO

''' <summary>frmImport as the user sees it: the file marks and the whole conversion.</summary>
Public Class FormTests
    Inherits InputFiles

    Private Shared Function Find(Of T As Control)(ByVal frm As Form, ByVal strName As String) As T
        Return CType(frm.Controls.Find(strName, True)(0), T)
    End Function

    <Fact>
    Public Sub LoadMarksFoundAndMissingFiles()
        WriteInput("Drug.txt", DrugLine(7))
        WriteInput("RX.txt", RxLine(500001, 5, 3, 7, 0))
        Using frm As New frmImport
            frm.Show()
            Dim lst As ListView = Find(Of ListView)(frm, "lstFiles")
            Assert.Equal({1, 0, 0, 0, 0, 1, 0}, lst.Items.Cast(Of ListViewItem)().Select(Function(i) i.ImageIndex))
        End Using
    End Sub

    <Fact>
    Public Sub StartConversionImportsAllSevenFiles()
        WriteInput("Drug.txt", DrugLine(7), "SHORT")
        WriteInput("Doctor.txt", DoctorLine(3))
        WriteInput("Patient.txt", PatientLine(5))
        WriteInput("PATEXT.txt", PatextLine(5, "PAD"))
        WriteInput("SIG.txt", SigLine(40, "APPLY"), SigLine(41, "TWICE"))
        WriteInput("RX.txt", RxLine(500001, 5, 3, 7, 40), RxLine(500002, 5, 3, 7, 41))
        WriteInput("REFILL.txt", RefillLine(500002, 5))
        Using frm As New frmImport
            frm.Show()
            Find(Of Button)(frm, "cmdImport").PerformClick()
            Dim lst As ListView = Find(Of ListView)(frm, "lstResults")
            Dim astrCounts = lst.Items.Cast(Of ListViewItem)().Select(Function(i) i.SubItems(1).Text & "/" & i.SubItems(2).Text)
            Assert.Equal({"1/1", "1/0", "1/0", "1/0", "2/0", "2/0", "1/0"}, astrCounts)
            Assert.Equal("Import Completed", Find(Of TextBox)(frm, "txtPercent").Text)
        End Using
        Dim xmlResults As New Xml.XmlDocument
        xmlResults.Load(Path.Combine(Application.StartupPath, "Results.xml"))
        Assert.Equal("1", Count(xmlResults.SelectSingleNode("ImportResults/DRUGImport"), "Failed"))
        Assert.Equal("1", Count(xmlResults.SelectSingleNode("ImportResults/RXINFOImport"), "Added"))
        Dim strPatInsID As String = CStr(Query("SELECT PatInsID FROM [PATINS] WHERE PatientID = @p0", "5").Rows(0)(0))
        Assert.Equal(strPatInsID, Query("SELECT PatInsID FROM [PATIENT] WHERE PatientID = @p0", "5").Rows(0)(0))
    End Sub

End Class
