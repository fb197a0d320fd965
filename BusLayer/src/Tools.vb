' Plain data carriers: accounting records with cached service and billing values, custom
' attributes and surcharges that each carry an attribute name, comparison type and value for
' evaluation, and packet data holding a type name, target IP and attribute dictionary. The three
' Structures are value types, so assigning one copies its fields, while PacketData is a class
' whose Attribs dictionary is reached by reference.
Imports System.Collections.Specialized

Public Structure AccountingData

#Region "Fields"

	Public CustomerID As Integer ' Customer ID. Valid only with Radius-aware devices (VSA)
	Public LoginID As String
	Public NasIP As String
	Public NasPort As String
	Public IP As String
	Public AcctSessionId As String
	Public StartTime As Date
	Public TotalTime As Integer ' Seconds
	Public InOctets As Long 	' Bytes
	Public OutOctets As Long 	' Bytes
	Public TerminationCause As Integer
	Public VoIP As Boolean
	Public BySeconds As Boolean
	Public DialedNumber As String

	' These values are filled here to avoid second queries
	Public ServiceID As Integer
	Public Bandwidth As Integer

	' Billing bits. Here to avoid querying V_Billing VIEW
	Public KByteFee As Decimal
	Public Seconds1 As Integer
	Public Seconds2 As Integer
	Public MinuteFee1 As Decimal
	Public MinuteFee2 As Decimal
	Public EnableSurcharges As Boolean

	Public CallingStationID As String

#End Region

	''' <summary>
	''' Sets only the six identifying fields; every other field keeps its type default (0, False,
	''' Nothing, or a zero Date) until filled separately.
	''' </summary>
	Public Sub New(ByVal InLoginID As String, ByVal InNasIP As String, ByVal InNasPort As String, ByVal InIP As String, ByVal AcctSessID As String, ByVal InStartTime As Date)
		LoginID = InLoginID
		NasIP = InNasIP
		NasPort = InNasPort
		' Concatenating with "" turns a Nothing argument into an empty string, so IP is never
		' Nothing after this constructor, unlike the other string fields.
		IP = InIP & ""
		StartTime = InStartTime
		AcctSessionId = AcctSessID
	End Sub

End Structure

Public Structure CustomAttrib

#Region "Fields"

	Public Name As String
	Public Value As String

	' Evaluation info
	Public EvalName As String
	Public EvalType As BusLayer.EvaluationType
	Public EvalValue As String

#End Region

	Public Sub New(ByVal AttribName As String, ByVal AttribValue As String, ByVal EvalAttribName As String, ByVal CompareType As EvaluationType, ByVal CompareValue As String)
		Name = AttribName
		Value = AttribValue

		EvalName = EvalAttribName
		EvalType = CompareType
		EvalValue = CompareValue
	End Sub
End Structure

Public Structure Surcharge

#Region "Fields"

	Public Value As Decimal
	Public Type As Integer ' Add, Set

	' Evaluation info
	Public EvalName As String
	Public EvalType As BusLayer.EvaluationType
	Public EvalValue As String

#End Region

	Public Sub New(ByVal SurchargeValue As Decimal, ByVal SurchargeType As Integer, ByVal EvalAttribName As String, ByVal CompareType As EvaluationType, ByVal CompareValue As String)
		Value = SurchargeValue
		Type = SurchargeType
		EvalName = EvalAttribName
		EvalType = CompareType
		EvalValue = CompareValue
	End Sub
End Structure

Public Class PacketData
	Public PacketTypeName As String
	Public TargetIP As String

    ''' <summary>
    ''' Each instance gets its own dictionary, created by either constructor; HybridDictionary keeps
    ''' a list while small and switches to a hashtable as entries grow.
    ''' </summary>
    Public Attribs As New HybridDictionary()

	Public Sub New()
		' Dont delete. This is mandatory for serialization
	End Sub

	Public Sub New(ByVal Packet As String, ByVal Target As String)
		PacketTypeName = Packet
		TargetIP = Target
	End Sub
End Class
