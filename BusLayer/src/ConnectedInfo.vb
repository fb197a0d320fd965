''' <summary>
''' Plain value-type record of one connection's addresses, session identifier, start time, balance,
''' service window, per-minute and per-kilobyte fees, expiration and billing model, with no
''' behavior.
''' </summary>
Public Structure ConnectedInfo
    Public LoginID As String
    Public IP As String
    Public NasIP As String
    Public NASPort As String
    Public AcctSessionId As String
    Public StartTime As DateTime
    Public Balance As Decimal
    Public ServiceStart As String
    Public ServiceEnd As String
    Public MinuteFee As Decimal
    Public KByteFee As Decimal
    Public MinuteFee2 As Decimal
    Public ExpirationDate As DateTime
    Public BillingModel As Integer
End Structure
