''' <summary>
''' Credit card kinds by numeric code, with 0 as the undefined value.
''' </summary>
Public Enum wfEnumCreditCardTypes
    wfCreditCardTypeUndefiened = 0
    wfCreditCardTypeAmex = 1
    wfCreditCardTypeVisa = 2
    wfCreditCardTypeMastercard = 3
    wfCreditCardTypeDiners = 4
End Enum
