Partial Class frmImport
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents cmdImport As System.Windows.Forms.Button
    Friend WithEvents ImageList1 As System.Windows.Forms.ImageList
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents lstFiles As System.Windows.Forms.ListView
    Friend WithEvents colConverted As System.Windows.Forms.ColumnHeader
    Friend WithEvents txtPercent As System.Windows.Forms.TextBox
    Friend WithEvents lstResults As System.Windows.Forms.ListView
    Friend WithEvents colImport As System.Windows.Forms.ColumnHeader
    Friend WithEvents colAdded As System.Windows.Forms.ColumnHeader
    Friend WithEvents colFailed As System.Windows.Forms.ColumnHeader
    Friend WithEvents tabImport As System.Windows.Forms.TabControl

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmImport))
        Dim item1 As System.Windows.Forms.ListViewItem = New System.Windows.Forms.ListViewItem("Drug.TXT", 0)
        Dim item2 As System.Windows.Forms.ListViewItem = New System.Windows.Forms.ListViewItem("Doctor.TXT", 0)
        Dim item3 As System.Windows.Forms.ListViewItem = New System.Windows.Forms.ListViewItem("Patient.TXT", 0)
        Dim item4 As System.Windows.Forms.ListViewItem = New System.Windows.Forms.ListViewItem("PatExt.TXT", 0)
        Dim item5 As System.Windows.Forms.ListViewItem = New System.Windows.Forms.ListViewItem("Sig.TXT", 0)
        Dim item6 As System.Windows.Forms.ListViewItem = New System.Windows.Forms.ListViewItem("RX.TXT", 0)
        Dim item7 As System.Windows.Forms.ListViewItem = New System.Windows.Forms.ListViewItem("Refill.TXT", 0)
        Dim item8 As System.Windows.Forms.ListViewItem = New System.Windows.Forms.ListViewItem(New String() {"Drug", "0", "0"}, 0)
        Dim item9 As System.Windows.Forms.ListViewItem = New System.Windows.Forms.ListViewItem(New String() {"Doctor", "0", "0"}, 0)
        Dim item10 As System.Windows.Forms.ListViewItem = New System.Windows.Forms.ListViewItem(New String() {"Patient", "0", "0"}, 0)
        Dim item11 As System.Windows.Forms.ListViewItem = New System.Windows.Forms.ListViewItem(New String() {"PatExt", "0", "0"}, 0)
        Dim item12 As System.Windows.Forms.ListViewItem = New System.Windows.Forms.ListViewItem(New String() {"Sig", "0", "0"}, 0)
        Dim item13 As System.Windows.Forms.ListViewItem = New System.Windows.Forms.ListViewItem(New String() {"RX", "0", "0"}, 0)
        Dim item14 As System.Windows.Forms.ListViewItem = New System.Windows.Forms.ListViewItem(New String() {"Refill", "0", "0"}, 0)
        Me.cmdImport = New System.Windows.Forms.Button
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.tabImport = New System.Windows.Forms.TabControl
        Me.TabPage1 = New System.Windows.Forms.TabPage
        Me.lstFiles = New System.Windows.Forms.ListView
        Me.colConverted = New System.Windows.Forms.ColumnHeader
        Me.txtPercent = New System.Windows.Forms.TextBox
        Me.TabPage2 = New System.Windows.Forms.TabPage
        Me.lstResults = New System.Windows.Forms.ListView
        Me.colImport = New System.Windows.Forms.ColumnHeader
        Me.colAdded = New System.Windows.Forms.ColumnHeader
        Me.colFailed = New System.Windows.Forms.ColumnHeader
        Me.tabImport.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdImport
        '
        Me.cmdImport.Location = New System.Drawing.Point(60, 204)
        Me.cmdImport.Name = "cmdImport"
        Me.cmdImport.Size = New System.Drawing.Size(112, 32)
        Me.cmdImport.TabIndex = 0
        Me.cmdImport.Text = "Start Conversion"
        '
        'ImageList1
        '
        Me.ImageList1.ImageSize = New System.Drawing.Size(16, 16)
        Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        '
        'tabImport
        '
        Me.tabImport.Controls.Add(Me.TabPage1)
        Me.tabImport.Controls.Add(Me.TabPage2)
        Me.tabImport.Location = New System.Drawing.Point(0, 0)
        Me.tabImport.Name = "tabImport"
        Me.tabImport.SelectedIndex = 0
        Me.tabImport.Size = New System.Drawing.Size(232, 196)
        Me.tabImport.TabIndex = 9
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.lstFiles)
        Me.TabPage1.Controls.Add(Me.txtPercent)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Size = New System.Drawing.Size(224, 170)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "Import Files"
        '
        'lstFiles
        '
        Me.lstFiles.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colConverted})
        Me.lstFiles.Items.AddRange(New System.Windows.Forms.ListViewItem() {item1, item2, item3, item4, item5, item6, item7})
        Me.lstFiles.LargeImageList = Me.ImageList1
        Me.lstFiles.Location = New System.Drawing.Point(0, 4)
        Me.lstFiles.Name = "lstFiles"
        Me.lstFiles.Size = New System.Drawing.Size(224, 144)
        Me.lstFiles.SmallImageList = Me.ImageList1
        Me.lstFiles.StateImageList = Me.ImageList1
        Me.lstFiles.TabIndex = 10
        Me.lstFiles.View = System.Windows.Forms.View.Details
        '
        'colConverted
        '
        Me.colConverted.Text = "Import Files"
        Me.colConverted.Width = 220
        '
        'txtPercent
        '
        Me.txtPercent.Location = New System.Drawing.Point(0, 148)
        Me.txtPercent.Name = "txtPercent"
        Me.txtPercent.Size = New System.Drawing.Size(224, 20)
        Me.txtPercent.TabIndex = 9
        Me.txtPercent.Text = ""
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.lstResults)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Size = New System.Drawing.Size(224, 170)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "Results"
        '
        'lstResults
        '
        Me.lstResults.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colImport, Me.colAdded, Me.colFailed})
        Me.lstResults.Items.AddRange(New System.Windows.Forms.ListViewItem() {item8, item9, item10, item11, item12, item13, item14})
        Me.lstResults.LargeImageList = Me.ImageList1
        Me.lstResults.Location = New System.Drawing.Point(0, 4)
        Me.lstResults.Name = "lstResults"
        Me.lstResults.Size = New System.Drawing.Size(224, 172)
        Me.lstResults.TabIndex = 11
        Me.lstResults.View = System.Windows.Forms.View.Details
        '
        'colImport
        '
        Me.colImport.Text = "Import"
        Me.colImport.Width = 100
        '
        'colAdded
        '
        Me.colAdded.Text = "Added"
        '
        'colFailed
        '
        Me.colFailed.Text = "Failed"
        '
        'frmImport
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(232, 250)
        Me.Controls.Add(Me.tabImport)
        Me.Controls.Add(Me.cmdImport)
        Me.Name = "frmImport"
        Me.Text = "LORRALOR Conversion"
        Me.tabImport.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage2.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
