' Gives SMath worksheets named functions that remember values across sessions in a key=value
' settings file, and that can load one matching row of a comma-separated data file into worksheet
' variables. Initialize loads the settings file into iniValues. ExpressionEvaluation then picks a
' branch by function name and argument count, reads or updates that dictionary and the worksheet
' context, and returns result terms in postfix order. Add2IniList and zdikey set iniDirty. On
' Dispose a dirty dictionary is written back only if the user agrees. Saved values are flat text
' triples that Convert2Terms turns back into terms.
Imports smath
Imports System.Windows.Forms
Imports System.IO

Public Class WizFunctions
	Implements Manager.IPluginHandleEvaluation
	Implements Math.IPluginLowLevelEvaluation
	''' <summary>
	''' Created anew on each file pick in GetFileName, which disposes the previous one.
	''' </summary>
	Friend WithEvents odlgTextFile As OpenFileDialog
	''' <summary>
	''' Built in Initialize; TermsHandled returns it as the list of function names this plugin
	''' evaluates.
	''' </summary>
	Private termInfos As Manager.TermInfo()
	Private assemblyInfos As Manager.AssemblyInfo()
	Private iniFileName As String
	''' <summary>
	''' In-memory copy of the settings file, shared by every function branch; ini edits touch only
	''' this until WriteIniFile runs.
	''' </summary>
	Private iniValues As Dictionary(Of String, String)
	''' <summary>
	''' Set by Add2IniList and zdikey. In the shown code only Initialize clears it, so a save does
	''' not reset it.
	''' </summary>
	Private iniDirty As Boolean

	Public ReadOnly Property Dependences As Manager.AssemblyInfo() Implements Manager.IPluginDependencies.Dependences
		Get
			Return assemblyInfos
		End Get
	End Property

	''' <summary>
	''' Must run before any evaluation, since it creates iniValues and fills it from disk.
	''' </summary>
	Public Sub Initialize() Implements Manager.IPlugin.Initialize
		Me.termInfos = New Manager.TermInfo() {
	New Manager.TermInfo("zztest", Manager.TermType.[Function], " Debug terms", Manager.FunctionSections.None, True),
	New Manager.TermInfo("zgfile", Manager.TermType.[Function], " (fn) - Get file name", Manager.FunctionSections.None, True),
	New Manager.TermInfo("zgdata", Manager.TermType.[Function], " (fn,key) - Get data for key from file fn", Manager.FunctionSections.None, True),
	New Manager.TermInfo("zgival", Manager.TermType.[Function], " (key) - Returns the value for key", Manager.FunctionSections.None, True),
	New Manager.TermInfo("zsival", Manager.TermType.[Function], " (key,value) - Set the value for key", Manager.FunctionSections.None, True),
	New Manager.TermInfo("zdikey", Manager.TermType.[Function], " (key) - Delete the key and value", Manager.FunctionSections.None, True),
	New Manager.TermInfo("zgilist", Manager.TermType.[Function], " Get the list of ini keys and values", Manager.FunctionSections.None, True)}
		Me.assemblyInfos = New Manager.AssemblyInfo() {
	New Manager.AssemblyInfo("Smath Studio", New Version(0, 96), New Guid("a37cba83-b69c-4c71-9992-55ff666763bd"))}

		' The settings directory path is joined directly to the file name, with no separator added
		' here.
		iniFileName = Manager.GlobalParams.SettingsDirectory & "WizFunctions.ini"
		iniValues = New Dictionary(Of String, String)
		iniDirty = False

		' The result is ignored; a missing file just leaves the dictionary empty.
		ReadIniFile()
	End Sub

	Public ReadOnly Property TermsHandled As Manager.TermInfo() Implements Manager.IPluginHandleEvaluation.TermsHandled
		Get
			Return Me.termInfos
		End Get
	End Property

#Region "IDisposable Support"
	Private disposedValue As Boolean ' To detect redundant calls

	' IDisposable
	Protected Overridable Sub Dispose(disposing As Boolean)
		' disposedValue makes a second Dispose call skip the save prompt.
		If Not Me.disposedValue Then
			If iniDirty Then
				If MsgBox("Save the Ini values?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
					WriteIniFile()
				End If
			End If
		End If
		Me.disposedValue = True
	End Sub

	' This code added by Visual Basic to correctly implement the disposable pattern.
	Public Sub Dispose() Implements Manager.IPlugin.Dispose
		' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub
#End Region

	''' <summary>
	''' Returns True only when the file existed and was read. Each line loses everything from its
	''' first ';', and what is left splits at its first '='. A line without '=' is skipped. Keys and
	''' values are not trimmed, and Dictionary.Add throws on a repeated key.
	''' </summary>
	Private Function ReadIniFile() As Boolean
		Dim bSuccess As Boolean

		bSuccess = False
		If FileIO.FileSystem.FileExists(iniFileName) Then
			Dim sKey, sValue As String
			Dim srInifile As StreamReader
			srInifile = FileIO.FileSystem.OpenTextFileReader(iniFileName)
			While Not srInifile.EndOfStream
				sValue = srInifile.ReadLine
				If Len(sValue) > 0 Then
					' InStr returns a position, so any nonzero value counts as True here and at
					' the '=' test below.
					If InStr(sValue, ";") Then
						sValue = Microsoft.VisualBasic.Left(sValue, InStr(sValue, ";") - 1)
					End If
					If InStr(sValue, "=") Then
						sKey = Microsoft.VisualBasic.Left(sValue, InStr(sValue, "=") - 1)
						sValue = Mid(sValue, InStr(sValue, "=") + 1)
						iniValues.Add(sKey, sValue)
					End If
				End If
			End While
			srInifile.Close()
			bSuccess = True
		End If

		Return bSuccess

	End Function

	''' <summary>
	''' Overwrites the whole file from iniValues. With no entries an existing file is emptied, and
	''' no new file is made.
	''' </summary>
	Private Function WriteIniFile() As Boolean
		Dim bSuccess As Boolean

		bSuccess = False
		' With entries or an existing file, the file is opened without append, so it is rewritten
		' in dictionary order.
		If iniValues.Count > 0 Or FileIO.FileSystem.FileExists(iniFileName) Then
			Dim swInifile As StreamWriter
			swInifile = FileIO.FileSystem.OpenTextFileWriter(iniFileName, False)
			For Each sItem As KeyValuePair(Of String, String) In iniValues
				swInifile.WriteLine(sItem.Key & "=" & sItem.Value)
			Next
			swInifile.Close()
			bSuccess = True
		End If

		Return bSuccess

	End Function

	''' <summary>
	''' Stores terms as flat triples of text, type and child count. For example, two terms give
	''' "a,t,c,b,t,c", and the trailing comma is cut off. Convert2Terms splits only on commas outside
	''' quotes, so only quoted term text may contain one.
	''' </summary>
	Private Sub Add2IniList(sKey As String, tTerms As Manager.Term())
		Dim sValue As String = Nothing		' value string to save

		' Str puts a leading space before non-negative numbers, so Trim is needed. For example,
		' Str(3) gives " 3" and is stored as "3".
		For counter As Integer = tTerms.GetLowerBound(0) To tTerms.GetUpperBound(0)
			sValue = sValue &
				tTerms(counter).ToString &
				"," & Trim(Str(tTerms(counter).Type)) &
				"," & Trim(Str(tTerms(counter).ChildCount)) &
				","
		Next
		' Cuts off the final comma added by the last loop pass.
		sValue = Microsoft.VisualBasic.Left(sValue, Len(sValue) - 1)

		If iniValues.ContainsKey(sKey) Then
			iniValues(sKey) = sValue
		Else
			iniValues.Add(sKey, sValue)
		End If
		iniDirty = True

	End Sub

	''' <summary>
	''' Inverse of Add2IniList. The stored string is read three fields at a time as text, type code
	''' and child count. For example, "x,1,0" gives a single term "x" of type 1 with no children.
	''' </summary>
	Private Function Convert2Terms(sValue As String) As List(Of Manager.Term)
		Dim tiCurrent As List(Of Manager.Term)
		Dim ttType, iChildren As Integer
		Dim sName As String
		Dim sValues As String()

		tiCurrent = New List(Of Manager.Term)
		' The lookahead matches a comma only when an even number of quote marks follow it to the
		' end of the string, that is, a comma outside quotes.
		sValues = System.Text.RegularExpressions.Regex.Split(sValue, ",(?=(?:[^""]*""[^""]*"")*[^""]*$)")
		For counter As Integer = sValues.GetLowerBound(0) To sValues.GetUpperBound(0) Step 3
			' The string field is converted to Integer implicitly; a non-numeric field throws.
			ttType = sValues(counter + 1)
			' For type codes above 1, the stored text is cut before its first '('; such text must
			' contain one, or Left gets a negative length.
			If ttType > 1 Then
				sName = Left(sValues(counter), InStr(sValues(counter), "(") - 1)
			Else
				sName = sValues(counter)
			End If
			iChildren = sValues(counter + 2)
			tiCurrent.Add(New Manager.Term(sName, ttType, iChildren))
		Next

		Return tiCurrent

	End Function

	''' <summary>
	''' Wraps text in double quotes, the form SMath uses for string operands.
	''' </summary>
	Private Function SMathString(s As String) As String
		Return """" & s & """"

	End Function

	''' <summary>
	''' Drops the first and last character. For example, a quoted path "C:\a.csv" of length 10
	''' becomes the inner 8 characters.
	''' </summary>
	Private Function UnSmathString(s As String) As String
		Return Mid(s, 2, Len(s) - 2)

	End Function

	Private Function GetFileName() As String
		' Only one dialog is kept; the previous one is disposed before a new one is made.
		If Not odlgTextFile Is Nothing Then odlgTextFile.Dispose()
		odlgTextFile = New OpenFileDialog
		Try
			With odlgTextFile
				.DefaultExt = "csv"
				.Filter = "Comma delimited (*.csv)|*.csv|All files|*.*"
				.Multiselect = False
				.ShowHelp = True
				.ShowReadOnly = False
				.ReadOnlyChecked = False
				.Title = "Select a file to open"
				.ValidateNames = True
				If (.ShowDialog() = DialogResult.OK) Then
					Return .FileName
				End If
			End With
		Catch ex As Exception
			MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Error reading file")
		End Try
		' Reached on cancel or after an error message. Callers compare with Nothing, which in VB
		' also matches an empty string.
		Return Nothing

	End Function

#Region "IPluginLowLevelEvaluation"
	''' <summary>
	''' Each branch requires the function name and an exact argument count, and a call matching none
	''' returns no terms. The method returns True in every case. Results are postfix: matrix
	''' elements come first, then row count, column count and a mat term whose child count is
	''' elements plus two.
	''' </summary>
	Public Function ExpressionEvaluation(root As Manager.Term, args As Manager.Term()(), ByRef context As Math.Store, ByRef result As Manager.Term()) As Boolean Implements Math.IPluginLowLevelEvaluation.ExpressionEvaluation
		Dim tifnreturn As New List(Of Manager.Term)
		Dim bSuccess As Boolean = False

#Region "Terms"
		If root.Type = Manager.TermType.[Function] And root.Text = "zztest" Then

			Dim sString As String = Nothing
			Dim target() As Manager.Term

			' Lists each argument's raw terms, then its preprocessed terms with type and child
			' count, for inspection in a message box.
			For argumItem As Integer = args.GetLowerBound(0) To args.GetUpperBound(0)
				sString = sString & "i=" & Str(argumItem) & ": "
				For countChild As Integer = args(argumItem).GetLowerBound(0) To args(argumItem).GetUpperBound(0)
					sString = sString & "j=" & Str(countChild) & ": <" & args(argumItem)(countChild).ToString & ">"
				Next

				target = Math.Decision.Preprocessing(args(argumItem), context)
				sString = sString & vbCrLf & "i=" & Str(argumItem) & ": "
				For countChild As Integer = target.GetLowerBound(0) To target.GetUpperBound(0)
					sString = sString & "j=" & Str(countChild) & ": <" & target(countChild).ToString & "["
					sString = sString & Trim(Str(target(countChild).Type)) & "]["
					sString = sString & Trim(Str(target(countChild).ChildCount)) & "]"
				Next
				sString = sString & vbCrLf
			Next
			MsgBox(sString)
			' zztest returns 1 once the message box is closed.
			tifnreturn.AddRange(Manager.Converter.ToTerms(1))
		Else
			' ***************** zgfile *****************
			If root.Type = Manager.TermType.[Function] And root.Text = "zgfile" And root.ChildCount = 1 Then
				' The first term of the first argument serves as the key, so a plain variable name
				' is expected there.
				Dim sKey As String = args(0)(0).ToString
				Dim sValue As String = Nothing
				Dim tiAssign As Manager.Term()
				Dim sFileName As String = Nothing
				' Lookup order is worksheet context, then ini, then a file dialog. The first two
				' return the stored value. The dialog result is defined in the context, saved to
				' the ini and returned as a quoted string, or 0 on cancel.
				If context.IsDefined(args(0)) Then				' key exists in memory
					tiAssign = Math.Decision.Preprocessing(args(0), context)
					tifnreturn.AddRange(tiAssign)
				Else	' Is in ini?
					If iniValues.TryGetValue(sKey, sValue) Then		'Key is in .csv ini file
						tiAssign = Convert2Terms(sValue).ToArray
						context.AddDefinition(sKey, tiAssign)
						tifnreturn.AddRange(tiAssign)
					Else						' Key does not exist yet
						sFileName = GetFileName()
						If sFileName = Nothing Then		' file does not exist or was not selected
							tifnreturn.AddRange(Manager.Converter.ToTerms(0))
						Else
							tiAssign = New Manager.Term() {New Manager.Term(SMathString(sFileName), Manager.TermType.Operand, 0)}
							context.AddDefinition(sKey, tiAssign)
							Add2IniList(sKey, tiAssign)				' Create key in ini file
							tifnreturn.AddRange(tiAssign)
						End If
					End If
				End If
			Else
				' ***************** zgdata ******************
				If root.Type = Manager.TermType.[Function] And root.Text = "zgdata" And root.ChildCount = 2 Then
					Dim sKey As String = args(0)(0).ToString
					Dim sValue As String = Nothing
					Dim tiAssign() As Manager.Term
					Dim srDataFile As StreamReader = Nothing
					Dim sFileName As String = Nothing
					Dim sLine As String = Nothing
					Dim sArray As String()
					Dim sColumns As String()
					Dim sTarget As String
					Dim iValue As Integer

					' Resolves the file name in the same order as zgfile and opens that file. On
					' cancel the reader stays Nothing.
					If context.IsDefined(args(0)) Then				' key exists in memory
						srDataFile = File.OpenText(UnSmathString(Math.Decision.Preprocessing(args(0), context)(0).ToString))
					Else
						If iniValues.TryGetValue(sKey, sValue) Then		' Key is in .csv ini file
							tiAssign = Convert2Terms(sValue).ToArray
							context.AddDefinition(sKey, tiAssign)
							srDataFile = File.OpenText(UnSmathString(Math.Decision.Preprocessing(args(0), context)(0).ToString))
						Else 			' Does not exist at all
							sFileName = GetFileName()
							If sFileName = Nothing Then
								tifnreturn.AddRange(Manager.Converter.ToTerms(0))
							Else
								tiAssign = New Manager.Term() {New Manager.Term(SMathString(sFileName), Manager.TermType.Operand, 0)}
								context.AddDefinition(sKey, tiAssign)
								Add2IniList(sKey, tiAssign)
								srDataFile = File.OpenText(sFileName)
							End If
						End If
					End If

					If Not srDataFile Is Nothing Then
						Try
							' Data files need a title line first and column names on the second
							' line. The key column comes first, and a row matches when its first
							' field equals the unquoted second argument.
							sLine = srDataFile.ReadLine				' skip title
							sLine = srDataFile.ReadLine				' read column names
							sColumns = sLine.Split(",")

							While Not srDataFile.EndOfStream			' scan for item in key column
								sLine = srDataFile.ReadLine
								sArray = sLine.Split(",")
								' The lookup key is re-evaluated for every line, and it must be a
								' quoted string because UnSmathString strips its ends.
								sKey = UnSmathString(Math.Decision.Preprocessing(args(1), context)(0).ToString)
								If sArray(0) = sKey Then
									iValue = 0
									' Take stops at the number of column names, and a shorter row
									' gives fewer elements. iValue ends as the element count.
									For Each sItem As String In sArray.Take(sColumns.Length)
										' A column named "null" returns its value without defining
										' a variable. Numeric text becomes a number, and other
										' text becomes a quoted string.
										If sColumns(iValue) = "null" Then
											If IsNumeric(sItem) Then
												tiAssign = Manager.Converter.ToTerms(sItem)
											Else
												tiAssign = Manager.Converter.ToTerms(SMathString(sItem))
											End If
										Else
											' A "name:unit" header defines name as value*unit, and
											' "name:null" defines it as the bare value. For
											' example, header "L:m" with field 2 defines L as 2*m.
											If InStr(sColumns(iValue), ":") > 0 Then
												sTarget = sColumns(iValue)
												sTarget = sTarget.Split(":"c)(0)
												Dim sUnit As String = sColumns(iValue).Split(":"c)(1)
												If sUnit = "null" Then
													tiAssign = Manager.Converter.ToTerms(sItem)
												Else
													tiAssign = Manager.Converter.ToTerms(sItem & "*" & sUnit)
												End If
												context.AddDefinition(sTarget, tiAssign)
											Else
												tiAssign = Manager.Converter.ToTerms(sItem)
												context.AddDefinition(sColumns(iValue), tiAssign)
											End If
										End If
										tifnreturn.AddRange(tiAssign)
										iValue += 1
									Next
									' For example, a matched row with 3 fields adds 3, 1 and mat
									' with 5 children, giving a 3 by 1 column matrix.
									tifnreturn.AddRange(Manager.Converter.ToTerms(iValue))
									tifnreturn.AddRange(Manager.Converter.ToTerms(1))
									tifnreturn.Add(New Manager.Term(Manager.Functions.Mat, Manager.TermType.[Function], iValue + 2))
									Exit While
								End If
							End While
						Finally
							srDataFile.Close()
						End Try
						' An empty list means the reader opened but no row's first field matched
						' the key, so 0 is returned.
						If tifnreturn.Count = 0 Then				' no row has the key
							tifnreturn.AddRange(Manager.Converter.ToTerms(0))
						End If
					Else
						tifnreturn.AddRange(Manager.Converter.ToTerms(0))
					End If
				Else
					' ************* zgival *******************
					If root.Type = Manager.TermType.[Function] And root.Text = "zgival" And root.ChildCount = 1 Then
						Dim sKey As String = args(0)(0).ToString
						Dim sValue As String = Nothing
						Dim tiAssign() As Manager.Term

						' Reads only the ini, ignoring the worksheet context, and then defines the
						' key in the context from the stored value.
						If iniValues.TryGetValue(sKey, sValue) Then
							tiAssign = Convert2Terms(sValue).ToArray
							context.AddDefinition(sKey, tiAssign)
							tifnreturn.AddRange(tiAssign)
						Else
							tifnreturn.AddRange(Manager.Converter.ToTerms(0))
						End If
					Else
						' ************** zsival ******************
						If root.Type = Manager.TermType.[Function] And root.Text = "zsival" And root.ChildCount = 2 Then
							Dim sKey As String = args(0)(0).ToString
							Dim tiAssign As Manager.Term()

							' The second argument is evaluated before storing, so the context and
							' the ini get its value and not the expression.
							tiAssign = Math.Decision.Preprocessing(args(1), context)
							context.AddDefinition(sKey, tiAssign)
							Add2IniList(sKey, tiAssign)
							tifnreturn.AddRange(tiAssign)
						Else
							' ************ zdikey *******************
							If root.Type = Manager.TermType.[Function] And root.Text = "zdikey" And root.ChildCount = 1 Then
								Dim sKey As String = args(0)(0).ToString

								' Removes only the ini entry; a context definition made earlier
								' stays. Returns 1 if removed, 0 if absent.
								If iniValues.ContainsKey(sKey) Then
									iniValues.Remove(sKey)
									iniDirty = True
									tifnreturn.AddRange(Manager.Converter.ToTerms(1))
								Else
									tifnreturn.AddRange(Manager.Converter.ToTerms(0))
								End If
							Else
								' *************** zgilist ****************
								If root.Type = Manager.TermType.[Function] And root.Text = "zgilist" And root.ChildCount = 1 Then
									' One argument is required even though it is not read here.
									If iniValues.Count = 0 Then
										tifnreturn.AddRange(Manager.Converter.ToTerms(0))
									Else
										For Each sItem As KeyValuePair(Of String, String) In iniValues
											tifnreturn.AddRange(Manager.Converter.ToTerms(SMathString(sItem.Key)))
											tifnreturn.AddRange(Convert2Terms(sItem.Value))
										Next
										tifnreturn.AddRange(Manager.Converter.ToTerms(iniValues.Count))
										tifnreturn.AddRange(Manager.Converter.ToTerms(2))
										' Each entry adds a quoted key and its decoded value, so n
										' entries give an n by 2 matrix. The mat term has 2n+2
										' children.
										tifnreturn.Add(New Manager.Term(Manager.Functions.Mat, Manager.TermType.[Function], (2 * iniValues.Count) + 2))
									End If
								End If
							End If
						End If
					End If
				End If
			End If
		End If
#End Region

		result = tifnreturn.ToArray
		' Unmatched calls also return True, with an empty result array.
		Return True

	End Function
#End Region

End Class
