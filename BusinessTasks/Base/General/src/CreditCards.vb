' Checks a credit card number in three steps, and any failure returns False. First the card type
' implied by the leading digits must equal the type the caller claims. Then the length must fit
' that type. Finally the Luhn checksum must be a multiple of 10.
Option Strict Off
Option Explicit On


Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools


Public Class CreditCards
	
	''' <summary>
	''' The undefined type can never pass, because mbCheckLength rejects it even when the number has
	''' no known prefix.
	''' </summary>
	Public Shared Function gbCheckCreditCardNumber(ByVal oClientInfo As ClientInfo, ByVal sCardNumber As String, ByVal lCardType As wfEnumCreditCardTypes) As Boolean
		If lCardType <> mlGetCartType(oClientInfo, sCardNumber) Then
			Exit Function
		End If
		
		If Not mbCheckLength(oClientInfo, sCardNumber, lCardType) Then
			Exit Function
		End If
		
		If Not mbCheckCheckNumber(oClientInfo, sCardNumber, lCardType) Then
			Exit Function
		End If
		
		gbCheckCreditCardNumber = True
	End Function
	
	''' <summary>
	''' Prefixes are tested from one digit to three: 4 is Visa, 51 to 55 Mastercard, 34 or 37 Amex,
	''' and 36, 38 or 300 to 305 Diners. Anything else, including an empty string, is the undefined
	''' type.
	''' </summary>
	Private Shared Function mlGetCartType(ByVal oClientInfo As ClientInfo, ByVal sCardNumber As String) As wfEnumCreditCardTypes
		Dim sCheck As String
		
		sCheck = Left(sCardNumber, 1)
		If sCheck = "4" Then
			mlGetCartType = wfEnumCreditCardTypes.wfCreditCardTypeVisa
			Exit Function
		End If
		
		sCheck = Left(sCardNumber, 2)
		If sCheck = "51" Or sCheck = "52" Or sCheck = "53" Or sCheck = "54" Or sCheck = "55" Then
			mlGetCartType = wfEnumCreditCardTypes.wfCreditCardTypeMastercard
			Exit Function
		End If
		
		If sCheck = "34" Or sCheck = "37" Then
			mlGetCartType = wfEnumCreditCardTypes.wfCreditCardTypeAmex
			Exit Function
		End If
		
		If sCheck = "36" Or sCheck = "38" Then
			mlGetCartType = wfEnumCreditCardTypes.wfCreditCardTypeDiners
			Exit Function
		End If
		
		sCheck = Left(sCardNumber, 3)
		If sCheck = "300" Or sCheck = "301" Or sCheck = "302" Or sCheck = "303" Or sCheck = "304" Or sCheck = "305" Then
			mlGetCartType = wfEnumCreditCardTypes.wfCreditCardTypeDiners
			Exit Function
		End If
		
		mlGetCartType = wfEnumCreditCardTypes.wfCreditCardTypeUndefiened
		
	End Function
	
	Private Shared Function mbCheckLength(ByVal oClientInfo As ClientInfo, ByVal sCardNumber As String, ByVal lCardType As wfEnumCreditCardTypes) As Boolean
		Select Case lCardType
			Case wfEnumCreditCardTypes.wfCreditCardTypeAmex
				mbCheckLength = Len(sCardNumber) = 15
			Case wfEnumCreditCardTypes.wfCreditCardTypeDiners
				mbCheckLength = Len(sCardNumber) = 14
			Case wfEnumCreditCardTypes.wfCreditCardTypeMastercard
				mbCheckLength = Len(sCardNumber) = 16
			Case wfEnumCreditCardTypes.wfCreditCardTypeVisa
				mbCheckLength = (Len(sCardNumber) = 13 Or Len(sCardNumber) = 16)
			Case Else
				mbCheckLength = (0 = 1)
		End Select
	End Function
	
	''' <summary>
	''' Runs the Luhn test from the rightmost digit, weighting digits alternately 1 and 2. A product
	''' of 10 or more has 9 taken off, which equals the sum of its two digits. Example:
	''' "79927398713" sums to 70, so it passes. A non-digit character makes CInt raise an error,
	''' which the handler turns into False.
	''' </summary>
	Private Shared Function mbCheckCheckNumber(ByVal oClientInfo As ClientInfo, ByVal sCardNumber As String, ByVal lCardType As wfEnumCreditCardTypes) As Boolean
		
		Dim iVal As Integer
		Dim lWeight As Integer
		Dim lSum As Integer
		Dim i As Integer
		Dim iThreshhold As Integer
		Dim sDigit As String
		Dim lErr As Integer
		
		On Error GoTo ErrHandle
		
		Select Case lCardType
			Case wfEnumCreditCardTypes.wfCreditCardTypeMastercard
				iThreshhold = 1
			Case wfEnumCreditCardTypes.wfCreditCardTypeVisa
				iThreshhold = 1
			Case wfEnumCreditCardTypes.wfCreditCardTypeAmex
				iThreshhold = 1
			Case wfEnumCreditCardTypes.wfCreditCardTypeDiners
				iThreshhold = 1
			Case Else
				Exit Function
		End Select
		
		lWeight = 1
		
		' iThreshhold is 1 for every accepted type, so every digit is included.
		For i = Len(sCardNumber) To iThreshhold Step -1
			sDigit = Mid(sCardNumber, i, 1)
			
			iVal = CInt(sDigit)
			
			iVal = iVal * lWeight
			
			If iVal >= 10 Then
				iVal = iVal - 10 + 1
			End If
			
			lSum = lSum + iVal
			
			If lWeight = 2 Then
				lWeight = 1
			Else
				lWeight = 2
			End If
		Next 
		
		' The expression rounds lSum up to the next multiple of 10 and subtracts lSum, so it is 0
		' only when lSum is already a multiple of 10. For example, a sum of 20 gives 0, while a
		' sum of 12 gives 8.
		If (((lSum + 9) \ 10) * 10 - lSum) = 0 Then
			mbCheckCheckNumber = True
		Else
			mbCheckCheckNumber = False
		End If
		
		Exit Function
ErrHandle: 
		
		mbCheckCheckNumber = False
		lErr = Err.Number
		
	End Function
End Class
