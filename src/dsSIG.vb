''' <summary>
''' Data set of the SIG codes that clsSIG reads from SIG.txt and clsRX looks up by sigPK.
''' </summary>
Public Class dsSIG
    Inherits DataSet

    Public Sub New()
        MyBase.New("dsSIG")
        With Tables.Add("SIGs").Columns
            .Add("sigPK", GetType(Integer))
            .Add("sigText", GetType(String))
            .Add("sigCode", GetType(String))
            .Add("sigDose", GetType(Integer))
            .Add("sigDays", GetType(Integer))
        End With
    End Sub

End Class
