' Reads a formula's text from tdQuantityFormulas, finds the parameter names written in square
' brackets, substitutes supplied numbers for them and evaluates the resulting expression.
' gcEvaluateFormula calls gasGetParameterNames for the same FormulaID, so the order in which names
' first appear fixes which semicolon-separated value each one receives.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Xml
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Eval

Public Class QuantityFormulas
	Public Shared Function gasGetParameterNames(ByVal oClientInfo As ClientInfo, _
									lFormulaID As Int32) As String()
		
           Dim sFormulaText As String = ""
		Dim bRecording As Boolean
		Dim i As Int32
		Dim sCmp As String = "", sParName As String = ""
		Dim sOneParam As String = ""
           Dim aNames(-1) As String

		'fill list of names
		sFormulaText=gsGetDBValue(oClientInfo, "FormulaText", "tdQuantityFormulas", "FormulaID=" & lFormulaID)
		If sFormulaText = "" Then Return aNames
           ' Characters between "[" and "]" are collected; on "]" the name is added unless empty
           ' or already listed, so "[a]*[b]+[a]" yields "a;b".
           For i = 1 To Len(sFormulaText)
               sCmp = Mid(sFormulaText, i, 1)
               If bRecording Then
                   If sCmp = "]" Then
                       ' Wrapping both sides in semicolons makes only whole names match, so "a" is
                       ' not found inside "ab".
                       If sOneParam <> "" And StringFunctions.InStr(-1, ";" & sParName & ";", ";" & sOneParam & ";", True) = 0 Then
                           If sParName <> "" Then sParName = sParName & ";"
                           sParName = sParName & sOneParam
                       End If
                       bRecording = False
                   Else
                       sOneParam = sOneParam & sCmp
                   End If
               ElseIf sCmp = "[" Then
                   bRecording = True
                   sOneParam = ""
               End If
           Next

		' With no bracketed names sParName stays empty, and Split then returns one empty element
		' rather than an empty array.
		aNames = Split(sParName, ";")
		Return aNames
	End Function
	Public Shared Function gcEvaluateFormula(ByVal oClientInfo As ClientInfo, _
									lFormulaID As Int32, _
									sValues As String) As Decimal
		
		Dim aValues(), aParameterNames() As String
		Dim i As Int32
		Dim oEval As EvalFunctions
		Dim sParam As String
		Dim sFormulaText As String

		sFormulaText=gsGetDBValue(oClientInfo, "FormulaText", "tdQuantityFormulas", "FormulaID=" & lFormulaID)
		If sFormulaText = "" Then Return 0
		aValues = Split(sValues, ";")
		aParameterNames = gasGetParameterNames(oClientInfo, lFormulaID)

		' Value i goes to name i; names beyond the supplied values become 0, so "[l]*[w]" with "2"
		' evaluates 2*0.
		For i = 0 To UBound(aParameterNames)
			sParam = "[" & aParameterNames(i) & "]"
			If UBound(aValues) >= i Then
				sFormulaText = Replace(sFormulaText, sParam, Str(gcCCur(aValues(i))))
			Else
				sFormulaText = Replace(sFormulaText, sParam, "0")
			End If
		Next

           ' Commas left anywhere in the text, such as a literal "1,5", become decimal points
           ' before evaluation.
           sFormulaText = Replace(sFormulaText, ",", ".")

		oEval = New EvalFunctions
		Try
			gcEvaluateFormula = gcCCur(oEval.Evaluate(sFormulaText))
		Catch ex As Exception
			oClientInfo.oErrors.bAddErrObj(ex)
		End Try

	End Function
	
   End Class
