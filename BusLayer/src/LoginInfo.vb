''' <summary>
''' Value-type record of a login's credentials, customer, connection limit and count, end date,
''' disable flags, balance, service and billing settings, fees and minimum times; as a structure it
''' is copied on assignment, so changing a copy leaves the original unchanged.
''' </summary>
Public Structure LoginInfo
    Public LoginID As String
    Public Password As String
    Public CustomerID As Integer
    Public MaxConn As Integer
    Public EndDate As Date
    Public Disable As Boolean
    Public Connections As Integer
    Public Balance As Decimal
    Public ServiceID As Integer
    Public EAPType As Integer
    Public VoIP As Boolean
    Public DialedNumber As String
    Public BillingModel As Integer
    Public StartTime As String
    Public EndTime As String
    Public MinuteFee As Decimal
    Public KByteFee As Decimal
    Public MinuteFee2 As Decimal
    Public ServiceDisable As Boolean
    Public IP As String
    Public EnableSurcharges As Boolean
    Public MinTime As Integer
    Public MinTime2 As Integer
End Structure
