''' <summary>
''' Services.BillingModel: a usage service is charged from the customer's balance.
''' </summary>
Public Enum BillingType
    Usage = 1
End Enum

''' <summary>
''' Surcharges.SurchargeType: Cents adds to both minute fees; any other value is charged once a call.
''' </summary>
Public Enum SurchargeType
    Cents = 1
End Enum
