''' <summary>
''' Values shared by the parts of ReconciliationForm and by Churn. The date values are SQL text
''' that the statements splice in as they are.
''' </summary>
Module pShare
    ' Connection string that ExecQry, FetchValue and GetDr run on.
    Public cnVals As String
    ' "Y" once a failure has been written to the execution log.
    Public terror As String = ""
    ' Date literal of the working day after the last working day, for example '12/15/2026'.
    Public nxtWDay As String
    ' Day of the month of nxtWDay, for example 15.
    Public nxDay As String
    ' Date literal of the last day of the last working day's month, for example '12/31/2026'.
    Public monthEnd As String
    ' Condition on dcl.tds_exemption that picks the financial year (April to March) of the last
    ' working day, for example finyear = '2026-2027'.
    Public tdsYear As String
End Module
