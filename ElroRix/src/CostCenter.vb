' Plain holder for a cost group's IDs and per-minute rate.
Imports System.Data.SqlClient

Public Class CostCenter
    ''' <summary>
    ''' Stored as text, not a number.
    ''' </summary>
    Public CostRatePerMinute As String
    Public Cat1IDForCostGroup As Integer
    Public CostGroupID As Integer
End Class
