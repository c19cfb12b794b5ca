Imports System.IO
Imports System.Xml
Public Class frmImport

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
    End Sub

    Private WithEvents clsDrug As clsDrug
    Private WithEvents clsDoctor As clsDoctor
    Private WithEvents clsPatient As clsPatient
    Private WithEvents clsRefills As clsRefills
    Private WithEvents clsRX As clsRX
    Private WithEvents clsSIG As clsSIG
    Private WithEvents clsInsurance As clsInsurance
    Private WithEvents fsWatchTemp As System.IO.FileSystemWatcher
    Dim xmlResults As XmlDocument

    Private Sub cmdImport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdImport.Click
        If checkFiles() Then
            beginImport()
        Else
            MsgBox("Proper files are not present, run conversion application before importing infromation.")
        End If
    End Sub
    ''' <summary>
    ''' Marks each expected file found in the startup folder and returns True only when all seven
    ''' list items show the found image.
    ''' </summary>
    Private Function checkFiles() As Boolean
        Dim fFiles As String()
        Dim i As Integer
        Dim strFile As String
        Dim lstItem As ListViewItem
        Dim fOK As Boolean

        fOK = True

        ' Every item starts on the missing image, so a file removed since the last check fails it.
        For Each lstItem In lstFiles.Items
            lstItem.ImageIndex = 0
        Next

        fFiles = Directory.GetFiles(Application.StartupPath & "\")

        If fFiles.Length > 0 Then
            For i = 0 To fFiles.Length - 1
                ' GetFiles returns full paths; only the lowercased file name is compared, so
                ' matching ignores case.
                strFile = Path.GetFileName(fFiles(i)).ToLower()

                If strFile = "drug.txt" Then
                    ' Item index must match the designer order of lstFiles; ImageIndex 1 means
                    ' found, 0 means missing.
                    lstFiles.Items(0).ImageIndex = 1
                ElseIf strFile = "doctor.txt" Then
                    lstFiles.Items(1).ImageIndex = 1
                ElseIf strFile = "patient.txt" Then
                    lstFiles.Items(2).ImageIndex = 1
                ElseIf strFile = "patext.txt" Then
                    lstFiles.Items(3).ImageIndex = 1
                ElseIf strFile = "sig.txt" Then
                    lstFiles.Items(4).ImageIndex = 1
                ElseIf strFile = "rx.txt" Then
                    lstFiles.Items(5).ImageIndex = 1
                ElseIf strFile = "refill.txt" Then
                    lstFiles.Items(6).ImageIndex = 1
                End If
            Next
        End If

        ' Any item still on image 0 fails the check; an empty folder leaves all seven on 0.
        For Each lstItem In lstFiles.Items
            If lstItem.ImageIndex = 0 Then
                fOK = False
            End If
        Next

        Return fOK

    End Function

    Private Sub beginImport()
        Dim root As XmlNode
        Dim branch As XmlNode

        ' Any exception ends the import at that file, the later files are skipped and the error is
        ' shown, yet the results tab and cleanUp still run, so partial results are saved.
        Try
            formatResults() 'Create root node of results doc
            root = xmlResults.SelectSingleNode("ImportResults") 'Get reference to result root node

            'Import Drug File
            clsDrug = New clsDrug() 'Instantiate Drug Class
            branch = clsDrug.importRecords() 'Begin Importing Records, gets xml results
            ' Row indexes of lstResults follow the item order set in the designer; reordering
            ' those items breaks these assignments.
            lstResults.Items(0).SubItems(1).Text = branch.SelectSingleNode("Results").Attributes.GetNamedItem("Added").Value 'Get records imported
            lstResults.Items(0).SubItems(2).Text = branch.SelectSingleNode("Results").Attributes.GetNamedItem("Failed").Value 'Get records not imported
            ' The branch belongs to another XmlDocument, so it is deep-copied into xmlResults with
            ' ImportNode first; appending it directly would throw.
            root.AppendChild(xmlResults.ImportNode(branch, True)) 'Import drug results node, get errors

            'Import Doctor File
            clsDoctor = New clsDoctor() 'Instantiate Doctor Class
            branch = clsDoctor.importRecords() 'Begin Importing Records, gets xml results
            lstResults.Items(1).SubItems(1).Text = branch.SelectSingleNode("Results").Attributes.GetNamedItem("Added").Value 'Get records imported
            lstResults.Items(1).SubItems(2).Text = branch.SelectSingleNode("Results").Attributes.GetNamedItem("Failed").Value 'Get records not imported
            root.AppendChild(xmlResults.ImportNode(branch, True)) 'Import doctor node, get errors

            'Import Insurance File

            clsInsurance = New clsInsurance()
            branch = clsInsurance.importRecords()
            lstResults.Items(3).SubItems(1).Text = branch.SelectSingleNode("Results").Attributes.GetNamedItem("Added").Value 'Get records imported
            lstResults.Items(3).SubItems(2).Text = branch.SelectSingleNode("Results").Attributes.GetNamedItem("Failed").Value 'Get records not imported
            root.AppendChild(xmlResults.ImportNode(branch, True)) 'Import insurance node, get errors

            'Import Patient File
            clsPatient = New clsPatient()
            branch = clsPatient.importRecords()
            lstResults.Items(2).SubItems(1).Text = branch.SelectSingleNode("Results").Attributes.GetNamedItem("Added").Value 'Get records imported
            lstResults.Items(2).SubItems(2).Text = branch.SelectSingleNode("Results").Attributes.GetNamedItem("Failed").Value 'Get records not imported
            root.AppendChild(xmlResults.ImportNode(branch, True)) 'Import patients node, get errors

            'Import SIG File
            clsSIG = New clsSIG()
            branch = clsSIG.importRecords()
            lstResults.Items(4).SubItems(1).Text = branch.SelectSingleNode("Results").Attributes.GetNamedItem("Added").Value 'Get records imported
            lstResults.Items(4).SubItems(2).Text = branch.SelectSingleNode("Results").Attributes.GetNamedItem("Failed").Value 'Get records not imported
            root.AppendChild(xmlResults.ImportNode(branch, True)) 'Import SIG node, get errors

            'Import RX File
            clsRX = New clsRX()
            ' The RX importer reads the SIG collection built by the step above, so SIG must always
            ' be imported before RX.
            clsRX.SIGs = clsSIG.SIGs
            branch = clsRX.importRecords()
            lstResults.Items(5).SubItems(1).Text = branch.SelectSingleNode("Results").Attributes.GetNamedItem("Added").Value 'Get records imported
            lstResults.Items(5).SubItems(2).Text = branch.SelectSingleNode("Results").Attributes.GetNamedItem("Failed").Value 'Get records not imported
            root.AppendChild(xmlResults.ImportNode(branch, True)) 'Import RX node, get errors

            'Import Refill File
            clsRefills = New clsRefills()
            ' Refills likewise depend on the RX collection, so this step must stay after the RX
            ' import.
            clsRefills.RXs = clsRX.RXs
            branch = clsRefills.importRecords()
            lstResults.Items(6).SubItems(1).Text = branch.SelectSingleNode("Results").Attributes.GetNamedItem("Added").Value 'Get records imported
            lstResults.Items(6).SubItems(2).Text = branch.SelectSingleNode("Results").Attributes.GetNamedItem("Failed").Value 'Get records not imported
            root.AppendChild(xmlResults.ImportNode(branch, True)) 'Import Refill node, get errors
        Catch exErr As Exception
            MsgBox("Import stopped: " & exErr.Message)
        End Try

        tabImport.SelectedTab = tabImport.TabPages.Item(1) 'Bring up result tab
        cleanUp() 'Clean up

    End Sub
    Private Sub formatResults()
        Dim root As XmlElement
        Dim att As XmlAttribute

        xmlResults = New XmlDocument

        root = xmlResults.CreateNode(XmlNodeType.Element, "", "ImportResults", "")
        att = xmlResults.CreateAttribute("Date")
        ' Only the date part is kept, with no time of day.
        att.Value = Now.Date
        root.Attributes.Append(att)
        xmlResults.AppendChild(root)

    End Sub
    Private Sub cleanUp()
        clsSIG = Nothing 'clear sig class
        clsRX = Nothing 'clear rx class
        clsPatient = Nothing 'clear patient class
        clsDrug = Nothing 'clear drug class
        clsDoctor = Nothing 'clear doctor class
        clsRefills = Nothing 'clear refills class

        'Write out results to file
        txtPercent.Text = "Import Completed"
        ' The file name is fixed, so each run replaces the previous Results.xml.
        xmlResults.Save(Application.StartupPath() & "\Results.xml")
    End Sub

    ''' <summary>
    ''' One handler serves the percentDone event of all seven importers, so the box shows whichever
    ''' reported last.
    ''' </summary>
    Public Sub Import_Status(ByVal strPercent As String) Handles clsDrug.percentDone, clsDoctor.percentDone, clsPatient.percentDone, clsRX.percentDone, clsSIG.percentDone, clsRefills.percentDone, clsInsurance.percentDone
        txtPercent.Text = strPercent
    End Sub

    Private Sub frmImport_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Called only to set the file icons; the returned flag is not used here.
        checkFiles()
    End Sub

End Class
