Imports System.IO
Imports System.Windows.Forms
Imports SMath.Manager
Imports SMath.Math
Imports Xunit

''' <summary>
''' Drives WizFunctions as the host does: Initialize, then ExpressionEvaluation with the terms of a
''' worksheet call. Dialogs and message boxes are answered by a timer on the test's thread.
''' </summary>
Public Class WizFunctionsTests
	''' <summary>
	''' A fresh temporary folder per test instance, ending in a separator so file names can be
	''' appended directly; pointing SettingsDirectory at it lets each test write WizFunctions.ini
	''' and CSV files where Initialize and the functions expect them.
	''' </summary>
	Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()) & Path.DirectorySeparatorChar
	''' <summary>
	''' Stands for the worksheet's definitions; a test may swap in a new Store to show that a value
	''' outlives the worksheet and comes from the plugin.
	''' </summary>
	Private context As New Store()

	Public Sub New()
		Directory.CreateDirectory(folder)
		GlobalParams.SettingsDirectory = folder
	End Sub

	Private Function Start() As WizFunctions
		Dim plugin As New WizFunctions()
		plugin.Initialize()
		Return plugin
	End Function

	Private Function Evaluate(plugin As WizFunctions, name As String, ParamArray args As String()) As Term()
		Dim result As Term() = Nothing
		' Builds a function term whose argument count matches args and turns each argument string
		' into terms, as the host would. The call must report that it handled the term, and the
		' answer comes back through result.
		Assert.True(plugin.ExpressionEvaluation(New Term(name, TermType.Function, args.Length), args.Select(Function(a) Converter.ToTerms(a)).ToArray(), context, result))
		Return result
	End Function

	''' <summary>The next dialog gets fileName typed in, if given, and its button clicked.</summary>
	Private Sub Answer(button As String, Optional fileName As String = Nothing)
		' Must be armed before the call that opens the dialog, since that call blocks. The modal
		' dialog's message loop then runs the Tick. The timer is disposed before the first click
		' so it cannot answer a later dialog too.
		Dim timer As New Timer With {.Interval = 200}
		AddHandler timer.Tick,
			Sub()
				' Copied to a list because a click closes the form and changes
				' Application.OpenForms during the loop.
				For Each dialog As Form In Application.OpenForms.Cast(Of Form)().ToList()
					Dim controls = dialog.Controls.Cast(Of Control)()
					' The first drop-down style ComboBox is taken as the file-name box of a file
					' dialog.
					If fileName IsNot Nothing Then controls.OfType(Of ComboBox)().First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = fileName
					For Each item In controls.OfType(Of Button)().Where(Function(b) b.Text = button).ToList()
						timer.Dispose()
						item.PerformClick()
					Next
				Next
			End Sub
		timer.Start()
	End Sub

	<Fact>
	Public Sub InitializeListsTermsAndLoadsIniSkippingCommentsAndSplittingAtFirstEquals()
		' Covers a comment line, a line with no equals sign, a trailing comment with extra comma
		' fields, and an equals sign inside quotes. Only the first comma field comes back, and a
		' missing key such as k3 gives 0.
		File.WriteAllLines(folder & "WizFunctions.ini", {"; values", "no value", "k1=5,0,0 ; five", "k2=""a=b"",0,0"})
		Dim plugin = Start()

		Assert.Equal({"zztest", "zgfile", "zgdata", "zgival", "zsival", "zdikey", "zgilist"}, plugin.TermsHandled.Select(Function(t) t.Text))
		Assert.Equal(Converter.ToTerms("5"), Evaluate(plugin, "zgival", "k1"))
		Assert.Equal(Converter.ToTerms("""a=b"""), Evaluate(plugin, "zgival", "k2"))
		Assert.Equal(Converter.ToTerms("0"), Evaluate(plugin, "zgival", "k3"))
	End Sub

	<Fact>
	Public Sub ZztestShowsItsArgumentsAndGivesOne()
		Answer("OK")
		Assert.Equal(Converter.ToTerms("1"), Evaluate(Start(), "zztest", "a", "2+3"))
	End Sub

	<Fact>
	Public Sub ZgfileTakesTheWorksheetThenStoredValuesThenTheDialog()
		Dim plugin = Start()
		' A name already defined in the worksheet is returned with no dialog. An undefined one
		' asks, and Cancel gives 0.
		context.AddDefinition("f1", Converter.ToTerms("""w.csv"""))
		Assert.Equal(Converter.ToTerms("""w.csv"""), Evaluate(plugin, "zgfile", "f1"))

		Answer("Cancel")
		Assert.Equal(Converter.ToTerms("0"), Evaluate(plugin, "zgfile", "f2"))

		Dim picked = """" & folder & "picked.csv"""
		File.WriteAllText(folder & "picked.csv", "")
		Answer("Open", folder & "picked.csv")
		Assert.Equal(Converter.ToTerms(picked), Evaluate(plugin, "zgfile", "f2"))

		' With an empty Store, f2 still resolves to the picked path without a dialog and is
		' defined again in the new context.
		context = New Store()
		Assert.Equal(Converter.ToTerms(picked), Evaluate(plugin, "zgfile", "f2"))
		Assert.True(context.IsDefined(Converter.ToTerms("f2")))
	End Sub

	<Fact>
	Public Sub ZgdataDefinesTheColumnsOfTheKeysRow()
		' The first line is a title and the second holds names, with name:unit pairs. Columns
		' named null are not defined. Text cells come back as strings, and the key z matches no
		' row.
		File.WriteAllLines(folder & "data.csv", {"Parts", "id,L:m,n:null,null,c", "a,1,2,x,3", "b,5,7,y,9"})
		context.AddDefinition("fn", Converter.ToTerms("""" & folder & "data.csv"""))

		Dim result = Evaluate(Start(), "zgdata", "fn", """b""")

		Assert.Equal(Converter.ToTerms("mat(b, 5*m, 7, ""y"", 9, 5, 1)"), result)
		Assert.Equal(Converter.ToTerms("5*m"), Decision.Preprocessing(Converter.ToTerms("L"), context))
		Assert.Equal(Converter.ToTerms("7"), Decision.Preprocessing(Converter.ToTerms("n"), context))
		Assert.Equal(Converter.ToTerms("9"), Decision.Preprocessing(Converter.ToTerms("c"), context))
		Assert.False(context.IsDefined(Converter.ToTerms("null")))
		Assert.Equal(Converter.ToTerms("0"), Evaluate(Start(), "zgdata", "fn", """z"""))
	End Sub

	<Fact>
	Public Sub KeysAreSetReadListedAndDeleted()
		Dim plugin = Start()
		Assert.Equal(Converter.ToTerms("0"), Evaluate(plugin, "zgilist", "0"))

		Assert.Equal(Converter.ToTerms("5"), Evaluate(plugin, "zsival", "k", "2+3"))
		Assert.Equal(Converter.ToTerms("5"), Decision.Preprocessing(Converter.ToTerms("k"), context))
		Assert.Equal(Converter.ToTerms("5"), Evaluate(plugin, "zgival", "k"))
		Assert.Equal(Converter.ToTerms("mat(""k"", 5, 1, 2)"), Evaluate(plugin, "zgilist", "0"))

		' Deleting gives 1 when the key existed and 0 when it is already gone.
		Assert.Equal(Converter.ToTerms("1"), Evaluate(plugin, "zdikey", "k"))
		Assert.Equal(Converter.ToTerms("0"), Evaluate(plugin, "zdikey", "k"))
		Assert.Equal(Converter.ToTerms("0"), Evaluate(plugin, "zgival", "k"))
	End Sub

	<Fact>
	Public Sub DisposeSavesChangedValuesThatTheNextStartReadsBackAsTerms()
		Dim plugin = Start()
		Evaluate(plugin, "zsival", "k", "g(m)*2")
		' Dispose shows a message box; Yes saves, and the next instance reads back the unevaluated
		' expression.
		Answer("Yes")
		plugin.Dispose()

		Assert.Equal(Converter.ToTerms("g(m)*2"), Evaluate(Start(), "zgival", "k"))
	End Sub
End Class
