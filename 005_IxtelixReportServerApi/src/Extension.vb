' Provides two helpers for report-server objects. The IsAdminMode extensions let each report
' object ask its ReportServerManager whether admin mode is on. Each one walks from the object to
' its Manager and returns False when either is Nothing. SourceCodeGeneration turns the
' variable-type parameters of a ParameterTypes collection into VB source. It builds a CodeDOM tree
' holding an enum of the variable names and a Friend module with an extension method that maps
' each enum member back to its @-prefixed report variable name. VBCodeProvider then writes that
' tree to a file.
Imports System.CodeDom
Imports System.CodeDom.Compiler
Imports System.IO
Imports System.Reflection
Imports System.Text

Friend Module ReportServerManagerExtensions

	<Runtime.CompilerServices.Extension>
	Friend Function IsAdminMode(textVar As TextVar) As Boolean
		' Each overload forwards to the ReportServerManager overload, so a missing object and a
		' missing Manager both end as False instead of throwing.
		If (textVar Is Nothing) Then Return False
		Return IsAdminMode(textVar.Manager)
	End Function

	<Runtime.CompilerServices.Extension>
	Friend Function IsAdminMode(reportSort As ReportSort) As Boolean
		If (reportSort Is Nothing) Then Return False
		Return IsAdminMode(reportSort.Manager)
	End Function

	<Runtime.CompilerServices.Extension>
	Friend Function IsAdminMode(parameterType As ParameterType) As Boolean
		If (parameterType Is Nothing) Then Return False
		Return IsAdminMode(parameterType.Manager)
	End Function

	<Runtime.CompilerServices.Extension>
	Friend Function IsAdminMode(parameterDetail As ParameterDetail) As Boolean
		If (parameterDetail Is Nothing) Then Return False
		Return IsAdminMode(parameterDetail.Manager)
	End Function

	<Runtime.CompilerServices.Extension>
	Friend Function IsAdminMode(parameter As Parameter) As Boolean
		If (parameter Is Nothing) Then Return False
		Return IsAdminMode(parameter.Manager)
	End Function

	<Runtime.CompilerServices.Extension>
	Friend Function IsAdminMode(report As Report) As Boolean
		If (report Is Nothing) Then Return False
		Return IsAdminMode(report.Manager)
	End Function

	<Runtime.CompilerServices.Extension>
	Friend Function IsAdminMode(reportTree As ReportTree) As Boolean
		If (reportTree Is Nothing) Then Return False
		Return IsAdminMode(reportTree.Manager)
	End Function

	<Runtime.CompilerServices.Extension>
	Friend Function IsAdminMode(repSrvManager As ReportServerManager) As Boolean
		If (repSrvManager Is Nothing) Then Return False
		Return repSrvManager.AdminMode
	End Function

End Module

Friend Class SourceCodeGeneration
	''' <summary>
	''' The whole compile unit is built in memory before the file is opened. The output is
	''' VariableExtensions.vb in the folder filePath, which replaces any earlier file of that name,
	''' and exceptions from writing propagate to the caller.
	''' </summary>
	Public Shared Function GenerateSourceCode(paramsTypes As ParameterTypes, enumTypeName As String, filePath As String) As Boolean
		Dim srcCodeNamespace As CodeNamespace
		Dim srcEnumType As CodeTypeDeclaration
		Dim srcEnumMember As CodeMemberField
		Dim srcDocuSummary As Text.StringBuilder
		Dim srcDocuComment As CodeCommentStatement

		Dim method As CodeMemberMethod
		Dim returnThing As CodeSnippetExpression

		Dim srcExtensionClass As CodeTypeDeclaration


		Dim srcCompileUnit = New CodeCompileUnit()
		' The VB generator reads this flag and emits Option Strict On at the top of the generated
		' file.
		srcCompileUnit.UserData("AllowLateBound") = False

		srcCodeNamespace = New CodeNamespace()

		srcEnumType = New CodeTypeDeclaration(enumTypeName)
		srcEnumType.IsEnum = True

		For Each paramType As ParameterType In paramsTypes
			' Only variable parameters become enum members, and all other ParType values are
			' skipped. Names are not de-duplicated, so two entries whose AppVarName is the same
			' after stripping give duplicate enum members.
			If paramType.ParType = ParType.Variable Then
				' For example, AppVarName "@StartDate" gives the member StartDate; the type
				' argument is the enum's own name.
				srcEnumMember = New CodeMemberField(enumTypeName, RemoveFirstSymbol(paramType.AppVarName))

				'' documentation
				srcDocuSummary = New Text.StringBuilder()
				srcDocuSummary.AppendLine("<summary>")
				srcDocuSummary.AppendLine(paramType.DisplayName)
				srcDocuSummary.Append("</summary>")
				' True marks a documentation comment, so the generator prefixes each line with '''
				' and DisplayName becomes the member's XML summary.
				srcDocuComment = New CodeCommentStatement(srcDocuSummary.ToString(), True)
				srcEnumMember.Comments.Add(srcDocuComment)

				srcEnumType.Members.Add(srcEnumMember)
			End If
		Next
		srcCodeNamespace.Types.Add(srcEnumType)


		'' extension methods
		srcExtensionClass = New CodeTypeDeclaration("VariableExtensions")
		srcExtensionClass.IsClass = True
		srcExtensionClass.TypeAttributes = Reflection.TypeAttributes.NotPublic

		' The VB generator emits a type carrying this flag as a Module, which VB requires for the
		' Extension attribute on GetRptVariableName.
		srcExtensionClass.UserData.Add("Module", True)

		method = New CodeMemberMethod()
		' The VB generator renders this as Friend, matching the NotPublic module.
		method.Attributes = MemberAttributes.FamilyAndAssembly
		method.Name = "GetRptVariableName"
		method.CustomAttributes.Add(New CodeAttributeDeclaration(New CodeTypeReference(GetType(System.Runtime.CompilerServices.ExtensionAttribute))))
		method.ReturnType = New CodeTypeReference("System.String")

		' add the method parameters:
		method.Parameters.Add(New CodeParameterDeclarationExpression(enumTypeName, "variable"))

		' CodeToString renders the argument reference as plain variable, so the snippet becomes
		' "@" + variable.ToString(). Enum ToString yields the member name, which restores the
		' prefix that RemoveFirstSymbol removed: StartDate returns @StartDate.
		returnThing = New CodeSnippetExpression("""@"" + " & CodeToString(New CodeArgumentReferenceExpression("variable")) & ".ToString()")
		method.Statements.Add(New CodeMethodReturnStatement(returnThing))
		srcExtensionClass.Members.Add(method)
		srcCodeNamespace.Types.Add(srcExtensionClass)


		srcCompileUnit.Namespaces.Add(srcCodeNamespace)

		Dim srcCodeProvider As VBCodeProvider = New VBCodeProvider()
		Dim srcFile = Path.Combine(filePath, "VariableExtensions.vb")
		Dim result = True
		Try
			Using srcStreamWriter = New StreamWriter(srcFile, False, Text.Encoding.UTF8)
				srcCodeProvider.GenerateCodeFromCompileUnit(srcCompileUnit, srcStreamWriter, GetGeneratorOptions())

				srcStreamWriter.Close()
			End Using
		Catch ex As Exception
			result = False
			Throw
		End Try

		Return result
	End Function

	Private Shared Function CodeToString(expr As CodeExpression) As String
		Dim srcCodeProvider As VBCodeProvider = New VBCodeProvider()

		Using script As TextWriter = New StringWriter()
			srcCodeProvider.GenerateCodeFromExpression(expr, script, New CodeGeneratorOptions)
			Return script.ToString
		End Using
	End Function

	''' <summary>
	''' VerbatimOrder keeps members in the order they were added, so enum members follow the order
	''' of paramsTypes; tab indents and no blank lines keep the file compact.
	''' </summary>
	Private Shared Function GetGeneratorOptions() As CodeGeneratorOptions
		Dim options As New CodeGeneratorOptions
		options.BlankLinesBetweenMembers = False
		options.IndentString = vbTab
		options.VerbatimOrder = True
		Return options
	End Function


	Private Shared Function RemoveFirstSymbol(text As String) As String
		If String.IsNullOrWhiteSpace(text) Then
			Return text
		ElseIf text.StartsWith("@") Then
			Return text.Substring(1)
		Else
			Return text
		End If
	End Function

End Class
