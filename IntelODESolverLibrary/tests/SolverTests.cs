/*
 * Runs each solver end to end through the plugin on the stub host API, using systems whose exact
 * solutions are known. Further tests check the error path and the state substitution in
 * SolveContext.Functions. Every solve starts at t = 0 and takes four steps, so each result has
 * five rows.
 */
using System;
using IntelODESolverLibrary;
using SMath.Manager;
using SMath.Math;
using SMath.Math.Numeric;
using Xunit;

public class SolverTests
{
	/// <summary>
	/// xUnit creates a new test class instance for each test, so definitions added here do not leak
	/// into other tests.
	/// </summary>
	private Store store = new Store();

	/// <summary>Calls name(x0, 0, t1, 4, D(t, x)) through the plugin as the host does.</summary>
	private TMatrix Solve(string name, string x0, string t1, string system)
	{
		var plugin = new ODESolverPlugin();
		plugin.Initialize();
		// D takes the arguments t and x, so the call D(t, x) in args expands to the system.
		store.AddDefinition("D", Converter.ToTerms(system), "t", "x");
		Term[][] args = { Converter.ToTerms(x0), Converter.ToTerms("0"), Converter.ToTerms(t1), Converter.ToTerms("4"), Converter.ToTerms("D(t, x)") };
		Term[] result = null;
		// The plugin matches on both name and child count, and the five-argument call matches the
		// solvers' form.
		Assert.True(plugin.ExpressionEvaluation(new Term(name, TermType.Function, 5), args, ref store, ref result));
		plugin.Dispose();
		return (TMatrix)Expression.Calculate(result, store);
	}

	private static void AssertRows(TMatrix rows, double t1, params Func<double, double>[] solution)
	{
		Assert.Equal(5, rows.unit.GetLength(0));
		Assert.Equal(solution.Length + 1, rows.unit.GetLength(1));
		for (int i = 0; i < 5; i++)
		{
			double t = rows.unit[i, 0].obj.ToDouble();
			// Times must match i*t1/4 to 9 decimals, while states need only 4 decimals.
			Assert.Equal(i * t1 / 4, t, 9);
			for (int j = 0; j < solution.Length; j++) Assert.Equal(solution[j](t), rows.unit[i, j + 1].obj.ToDouble(), 4);
		}
	}

	[Fact]
	public void Rkm9stSolvesDecay()
	{
		// x' = -x with x(0) = 1 has the solution e^-t.
		AssertRows(Solve("rkm9st", "mat(1, 1, 1)", "1", "mat(-x[1], 1, 1)"), 1, t => Math.Exp(-t));
	}

	[Theory]
	[InlineData("rkm9mkn")]
	[InlineData("rkm9mka")]
	public void Rkm9mSolvesOscillator(string name)
	{
		// The system x1' = x2, x2' = -x1 starting from (0, 1) gives sin t and cos t.
		AssertRows(Solve(name, "mat(0, 1, 2, 1)", "2", "mat(x[2], -x[1], 2, 1)"), 2, Math.Sin, Math.Cos);
	}

	[Theory]
	[InlineData("mk52lfn")]
	[InlineData("mk52lfa")]
	public void Mk52lfSolvesStiffSystem(string name)
	{
		// x' = -1000(x - t) + 1 with x(0) = 1 has the solution t + e^(-1000t). The fast decaying
		// part makes the system stiff.
		AssertRows(Solve(name, "mat(1, 1, 1)", "0.01", "mat(-1000*(x[1] - t) + 1, 1, 1)"), 0.01, t => t + Math.Exp(-1000 * t));
	}

	[Fact]
	public void ErrorCodeOfTheRoutineEndsTheEvaluation()
	{
		// x' = x^2 with x(0) = 1 has the solution 1/(1 - t), which grows without bound at t = 1,
		// before t1 = 2 is reached.
		var error = Assert.Throws<InvalidOperationException>(() => Solve("rkm9st", "mat(1, 1, 1)", "2", "mat(x[1]^2, 1, 1)"));
		Assert.Contains("error code", error.Message);
	}

	[Fact]
	public unsafe void FunctionsPutsInTheStateByIndexOrWhole()
	{
		store.AddDefinition("i", Converter.ToTerms("1"));
		// With i = 1, x[2] + t gives 4 + 0.5 = 4.5. The index i + 1 is several terms, so x is
		// replaced by the whole vector and el picks the second entry: 4 * 10 = 40.
		SolveContext.Init(new Term("t", TermType.Operand, 0), new Term("x", TermType.Operand, 0), Converter.ToTerms("mat(x[2] + t, x[i + 1] * 10, 2, 1)"), ref store);
		double[] x = { 3, 4 }, dx = new double[2];
		fixed (double* px = x, pdx = dx) SolveContext.Functions(2, 0.5, px, pdx);
		Assert.Equal(new[] { 4.5, 40 }, dx);
	}
}
