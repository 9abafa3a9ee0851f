Imports System.Runtime.InteropServices
Imports System.Reflection
Imports Grasshopper.Kernel

<Assembly: AssemblyTitle("Math Components")> 
<Assembly: AssemblyDescription("More math components for Grasshopper")>
<Assembly: AssemblyCompany("Example Author")> 
<Assembly: AssemblyProduct("Math Components")> 
<Assembly: AssemblyCopyright("Copyright © 2011, Example Author")> 
<Assembly: AssemblyVersion("1.0.*")> 

Namespace StringComponents
''' <summary>
''' Outputs True only when the string passes every supplied pattern; an empty or missing pattern is
''' skipped, so with neither pattern connected the output is True.
''' </summary>
Public Class Component_StringMatch
	Inherits GH_Component
	Public Sub New()
		MyBase.New("Match Strings","SMatch","Match a string against a pattern","Sets","Strings")
	End Sub

	Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
		Get
			Return My.Resources.Default_24x24_MatchString
		End Get
	End Property

	Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
		Get
			Return GH_Exposure.tertiary Or GH_Exposure.obscure
		End Get
	End Property

	Public Overrides ReadOnly Property ComponentGuid() As Guid
		Get
			Return new Guid("{3756C55F-95C3-442c-A027-6B3AB0455A94}")
		End Get
	End Property

	Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
		pManager.AddTextParameter("String","S","String to match",GH_ParamAccess.item)
		pManager.AddTextParameter("Pattern","P","Optional wildcard pattern for matching",GH_ParamAccess.item)
		pManager.AddTextParameter("RegEx","R","Optional RegEx pattern for matching",GH_ParamAccess.item)
		' Case defaults to true, so matching is case-sensitive unless it is turned off.
		pManager.AddBooleanParameter("Case","C","Compare using case-sensitive matching",GH_ParamAccess.item,true)

		' Only the two patterns may be left unconnected; String and Case must have data or the
		' solve returns without output.
		pManager.Param(1).Optional = True
		pManager.Param(2).Optional = True
	End Sub

	Protected Overrides Sub RegisterOutputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)
		pManager.AddBooleanParameter("Match","M","True if the string adheres to all supplied patterns",GH_ParamAccess.item)
	End Sub

	Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)
		Dim sOriginal As String = Nothing
		Dim sWildcard As String = Nothing
		Dim sRegEx As String = Nothing
		Dim bCase As Boolean = True

		If Not (DA.GetData(0,sOriginal)) Then
			Return
		End If

		If Not (DA.GetData(3,bCase)) Then
			Return
		End If

		DA.GetData(1,sWildcard)
		DA.GetData(2,sRegEx)

		' A Nothing string leaves the output unset, before any method is called on it.
		If sOriginal Is Nothing Then
			Return
		End If

		' For case-insensitive matching the string and the wildcard are upper-cased here so Like
		' compares them on equal terms; the RegEx pattern is left as typed and gets IgnoreCase
		' below instead.
		If Not bCase Then
			sOriginal = sOriginal.ToUpperInvariant()
			If sWildcard IsNot Nothing Then
				sWildcard = sWildcard.ToUpperInvariant()
			End If
		End If

		' Like uses VB wildcards (? one character, * any run, # one digit, [..] a set); for
		' example "Wall_02" Like "Wall_##" is True, while "wall_02" Like "Wall_##" is False when
		' Case is true.
		If Not String.IsNullOrEmpty(sWildcard) Then
			If bCase Then
				If Not sOriginal Like sWildcard Then
					DA.SetData(0,False)
					Return
				End If
			Else
				If Not sOriginal.ToUpperInvariant() Like sWildcard.ToUpperInvariant() Then
					DA.SetData(0,False)
					Return
				End If
			End If
		End If

		If Not String.IsNullOrEmpty(sRegEx) Then
			Dim rxOptions As Text.RegularExpressions.RegexOptions = Text.RegularExpressions.RegexOptions.CultureInvariant

			' Text containing Environment.NewLine gets Multiline, so ^ and $ match at each line;
			' otherwise Singleline, so . also matches a lone newline character.
			If sOriginal.Contains(Environment.NewLine) Then
				rxOptions = rxOptions Or Text.RegularExpressions.RegexOptions.Multiline
			Else
				rxOptions = rxOptions Or Text.RegularExpressions.RegexOptions.Singleline
			End If

			If Not bCase Then
				rxOptions = rxOptions Or Text.RegularExpressions.RegexOptions.IgnoreCase
			End If

			' The pattern is built on every solve; an invalid pattern throws from this
			' constructor.
			Dim rx As Text.RegularExpressions.Regex = New Text.RegularExpressions.Regex(sRegEx,rxOptions)

			If Not rx.IsMatch(sOriginal) Then
				DA.SetData(0,False)
				Return
			End If
		End If

		' Reached only when every non-empty pattern has matched.
		DA.SetData(0,True)

	End Sub

End Class

''' <summary>
''' Outputs the edit distance: the fewest single-character insertions, deletions and substitutions
''' that turn A into B.
''' </summary>
Public Class Component_StringDistance
	Inherits GH_Component

	Public Sub New()
		MyBase.New("String Distance","SDist","Compute the Levenshtein distance between two strings.","Sets","Strings")
	End Sub

	Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
		Get
			Return My.Resources.Default_24x24_StringDistance
		End Get
	End Property

	Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
		Get
			Return GH_Exposure.tertiary Or GH_Exposure.obscure
		End Get
	End Property

	Public Overrides ReadOnly Property ComponentGuid() As Guid
		Get
			Return New Guid("{F7608C4D-836C-4adf-9D1F-3B04E6A2647D}")
		End Get
	End Property

	Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
		pManager.AddTextParameter("String A","A","First string",GH_ParamAccess.item)
		pManager.AddTextParameter("String B","B","Second string",GH_ParamAccess.item)
		pManager.AddBooleanParameter("Case","C","Compare using case-sensitive matching",GH_ParamAccess.item,true)
	End Sub

	Protected Overrides Sub RegisterOutputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)
		pManager.AddIntegerParameter("Distance","D","Levenshtein distance between the two strings",GH_ParamAccess.item)
	End Sub

	Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)
		Dim sA As String = Nothing
		Dim sB As String = Nothing
		Dim bCase As Boolean = True

		If Not DA.GetData(0,sA) Then
			Return
		End If

		If Not DA.GetData(1,sB) Then
			Return
		End If

		If Not DA.GetData(2,bCase) Then
			Return
		End If

		' With one side empty the distance is the other string's length, for example A = "" and B
		' = "abc" gives 3; case cannot change that, so upper-casing happens only in the last
		' branch.
		If sA.Length = 0 Then
			If sB.Length = 0 Then
				DA.SetData(0,0)
			Else
				DA.SetData(0,Math.Abs(sA.Length - sB.Length))
			End If
		ElseIf sB.Length = 0 Then
				DA.SetData(0,Math.Abs(sA.Length - sB.Length))
		Else
			If Not bCase Then
				sA = sA.ToUpperInvariant()
				sB = sB.ToUpperInvariant()
			End If
			' For example "kitten" and "sitting" give 3; with Case off, "Abc" and "abc" both
			' become "ABC" and give 0.
			Dim iDistance As Integer = Grasshopper.Kernel.GH_StringMatcher.LevenshteinDistance(sA,sB)
			DA.SetData(0,iDistance)
		End If
	End Sub
End Class
End Namespace
