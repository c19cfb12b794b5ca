''' <summary>
''' Data set of the prescriptions that clsRX reads from RX.txt and clsRefills looks up by rxNumber.
''' </summary>
Public Class dsRXs
    Inherits DataSet

    Public Sub New()
        MyBase.New("dsRXs")
        With Tables.Add("RXs").Columns
            .Add("rxPatient", GetType(Integer))
            .Add("rxNumber", GetType(Integer))
            .Add("rxLastRefill", GetType(Integer))
            .Add("rxQTYLeft", GetType(Double))
            .Add("rxDoctor", GetType(Integer))
            .Add("rxDrug", GetType(Integer))
            .Add("rxSig", GetType(String))
            .Add("rxPS", GetType(String))
        End With
    End Sub

End Class
