Imports System.Data.SqlClient
Imports System.IO

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Input lines in each file's fixed-width layout, written beside the program as the importers
''' open them and removed after each test, and rows read back from the database.
''' </summary>
Public MustInherit Class InputFiles
    Implements IDisposable

    Private Shared ReadOnly s_astrFiles As String() = {"Drug.txt", "Doctor.txt", "Patient.txt", "PATEXT.txt", "SIG.txt", "RX.txt", "REFILL.txt", "Results.xml"}

    Protected Shared Sub WriteInput(ByVal strName As String, ByVal ParamArray astrLines() As String)
        File.WriteAllLines(Path.Combine(Application.StartupPath, strName), astrLines)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each strName As String In s_astrFiles
            File.Delete(Path.Combine(Application.StartupPath, strName))
        Next
    End Sub

    Protected Shared Function Count(ByVal xmlNode As Xml.XmlNode, ByVal strName As String) As String
        Return xmlNode.SelectSingleNode("Results").Attributes(strName).Value
    End Function

    ''' <summary>The rows of a query, every value as text; @p0, @p1 ... take the values.</summary>
    Protected Shared Function Query(ByVal strSQL As String, ByVal ParamArray astrValues() As String) As DataTable
        Using cn As New SqlConnection("server=(local);uid=sa;pwd=test;database=RXDATASQL"), cmd As New SqlCommand(strSQL, cn)
            For i As Integer = 0 To astrValues.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, astrValues(i))
            Next
            cn.Open()
            Dim tbl As New DataTable
            tbl.Load(cmd.ExecuteReader())
            Return tbl
        End Using
    End Function

    Private Shared Function L(ByVal strValue As String, ByVal nWidth As Integer) As String
        Return strValue.PadRight(nWidth).Substring(0, nWidth)
    End Function

    Private Shared Function N(ByVal nValue As Long, ByVal nWidth As Integer) As String
        Return nValue.ToString(New String("0"c, nWidth))
    End Function

    ''' <summary>88 characters: AWP 12.34, cost 9.99.</summary>
    Protected Shared Function DrugLine(ByVal nDrugID As Integer) As String
        Return L("AMOXICILLIN", 19) & L("500MG", 9) & "CAP" & N(100, 6) & N(nDrugID, 5) & "12345678901" &
            L("GCN1", 9) & "2" & "EA " & "G" & "0001234" & "0000999" & "0002000"
    End Function

    ''' <summary>292 characters, the name written last name first.</summary>
    Protected Shared Function DoctorLine(ByVal nMDID As Integer) As String
        Return L("SMITH, JOHN", 25) & "DEA" & L("1 MAIN ST", 25) & L("SPRINGFIELD", 16) & " IL " & "627011234" &
            "AB1234567" & "217-555-1234" & N(nMDID, 5) & L("EIN", 135) & L("TAX", 25) & L("217/5559999", 12) &
            L("217-555-0000", 12)
    End Function

    ''' <summary>393 characters.</summary>
    Protected Shared Function PatientLine(ByVal nPatientID As Integer) As String
        Return L("DOE, JANE", 25) & L("2 ELM ST", 25) & L("APT 1", 25) & L("SPRINGFIELD", 16) & " IL " & L("62702", 9) &
            " Y   " & "MS01F" & "19800115" & N(nPatientID, 5) & "00000" & "217-555-4321" & L("PEN", 25) &
            L("NONE", 214) & L("", 7) & "NNN"
    End Function

    ''' <summary>124 characters.</summary>
    Protected Shared Function PatextLine(ByVal nPatientID As Integer, ByVal strGroup As String) As String
        Return "01" & "CAR01" & L(strGroup, 3) & L("", 5) & N(nPatientID, 5) & "1" & L("PRFX", 6) & "01" & "800115" &
            L("PERS1", 11) & New String("0"c, 40) & L("CARD123", 20) & "DOFB1" & "D2 " & "1" & L("SECGRP", 7) & "YN"
    End Function

    ''' <summary>151 characters.</summary>
    Protected Shared Function SigLine(ByVal nKey As Integer, ByVal strText As String) As String
        Return L(strText, 126) & N(nKey, 7) & L("1C", 8) & "00001" & "00030"
    End Function

    ''' <summary>72 characters: 30 left, last refill 3, SIG keys in the first two slots.</summary>
    Protected Shared Function RxLine(ByVal nNumber As Integer, ByVal nPatientID As Integer, ByVal nMDID As Integer,
                                     ByVal nDrugID As Integer, ByVal nSigKey As Integer, Optional ByVal nSigKey2 As Integer = 0) As String
        Return N(nPatientID, 5) & N(nNumber, 6) & "03" & "00000030000" & N(nMDID, 5) & N(nDrugID, 5) & N(nSigKey, 7) &
            N(nSigKey2, 7) & New String("0"c, 21) & "PS1"
    End Function

    ''' <summary>119 characters: quantity 10, copay 5.00, price 10.00, AWP 12.00.</summary>
    Protected Shared Function RefillLine(ByVal nRXNumber As Integer, ByVal nPatientID As Integer) As String
        Return N(nPatientID, 5) & "20201231" & N(nRXNumber, 6) & "01" & "002" & "00000010000" & "201231" & "1230" &
            N(3, 6) & "00500" & "00100" & "0001000" & "0000900" & "0000800" & "0001100" & "0001200" & "007" & "BD" &
            "12345678901" & "RYNABCD"
    End Function

End Class
