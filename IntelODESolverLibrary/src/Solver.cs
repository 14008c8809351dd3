/*
 * Solves initial value problems for the worksheet through native routines of the dodesol library.
 * Each of the five partial classes gives Solver.Solve a Routine that calls its own native entry
 * point, adding the shared rhs callback and, for two of them, jacmat. Solve reads the start
 * vector, the time span and the point count, and stores the system in SolveContext. It then calls
 * the routine once per interval while the routine advances t and y in place. Every callback
 * evaluates the worksheet system through SolveContext.Functions, so SolveContext.Init must come
 * before the first routine call.
 */
using System;
using System.Runtime.InteropServices;
using SMath.Manager;
using SMath.Math;
using SMath.Math.Numeric;

namespace IntelODESolverLibrary
{
	/// <summary>The right-hand side that the native routine calls back: f = D(t, y).</summary>
	[UnmanagedFunctionPointer(CallingConvention.Cdecl)]
	public unsafe delegate void Rhs(int* n, double* t, double* y, double* f);

	/// <summary>The Jacobi matrix a of the right-hand side, n by n, by columns.</summary>
	[UnmanagedFunctionPointer(CallingConvention.Cdecl)]
	public unsafe delegate void Jacmat(int* n, double* t, double* y, double* a);

	/// <summary>
	/// The common shape of the native calls without their callbacks, so that Solve can drive any of
	/// the five routines the same way.
	/// </summary>
	internal unsafe delegate void Routine(int* ipar, int* n, double* t, double* tEnd, double* y, double* h, double* hm, double* ep, double* tr, double* dpar, int* kd, int* ierr);

	internal static unsafe class Solver
	{
		internal const string Library = "dodesol";

		/// <summary>
		/// Dereferences n and t and passes y and f straight on, so the system's derivatives are
		/// written into the native routine's own output array.
		/// </summary>
		internal static readonly Rhs rhs = (n, t, y, f) => SolveContext.Functions(*n, *t, y, f);

		/// <summary>
		/// Like rhs, this delegate sits in a static readonly field, so it stays reachable for as
		/// long as the native code may call back through it.
		/// </summary>
		internal static readonly Jacmat jacmat = Jacobi;

		/// <summary>
		/// Builds the Jacobi matrix by forward differences: it evaluates the system once at y, then
		/// once more for each column with only y[j] shifted. That makes n + 1 evaluations in all.
		/// </summary>
		private static void Jacobi(int* n, double* t, double* y, double* a)
		{
			int size = *n;
			double* f0 = stackalloc double[size];
			double* f1 = stackalloc double[size];
			SolveContext.Functions(size, *t, y, f0);
			for (int j = 0; j < size; j++)
			{
				// The step is scaled to the entry but never below 1e-7. For example, y[j] = 0
				// gives delta = 1e-7, and y[j] = 500 gives delta = 5e-5.
				double yj = y[j], delta = 1e-7 * Math.Max(Math.Abs(yj), 1.0);
				y[j] = yj + delta;
				SolveContext.Functions(size, *t, y, f1);
				// y is the routine's own state array, so the entry must be restored before the
				// next column. Otherwise later columns, and the routine itself, would see the
				// shifted value.
				y[j] = yj;
				// Stores the matrix by columns: entry (i, j) goes to a[i + j*n]. With n = 2, the
				// entry (1, 0) goes to a[1] and the entry (0, 1) goes to a[2].
				for (int i = 0; i < size; i++) a[i + j * size] = (f1[i] - f0[i]) / delta;
			}
		}

		/// <summary>name(x0, t0, t1, points, D(t, x)): the rows t_i, x(t_i) at points + 1 equally
		/// spaced times from t0 to t1, the routine solving from each time to the next.</summary>
		internal static bool Solve(Term[][] args, ref Store store, ref Term[] terms, Routine routine)
		{
			// The start vector must evaluate to a matrix. Its first column gives y, and its row
			// count gives n.
			TMatrix x0 = (TMatrix)Expression.Calculate(args[0], store);
			double t0 = Expression.Calculate(args[1], store).obj.ToDouble();
			double t1 = Expression.Calculate(args[2], store).obj.ToDouble();
			// The point count is truncated to an int. For example, 4 gives 4 intervals and 5 rows.
			int points = (int)Expression.Calculate(args[3], store).obj.ToDouble();
			int n = x0.unit.GetLength(0), ierr = 0;
			// These values are passed by pointer. t and h are therefore carried from one interval
			// call to the next, and each row records t, so each call must leave t at tEnd, as the
			// tests check.
			double t = t0, h = 1e-7, hm = 1e-12, ep = 1e-6, tr = 1e-3;
			var y = new double[n];
			for (int j = 0; j < n; j++) y[j] = x0.unit[j, 0].obj.ToDouble();
			// The work arrays stay the same across all interval calls. dpar gets max(13n, (7 +
			// 2n)n) entries: n = 2 gives max(26, 22) = 26, and n = 4 gives max(52, 60) = 60.
			var ipar = new int[128];
			var kd = new int[n];
			var dpar = new double[Math.Max(13 * n, (7 + 2 * n) * n)];
			// Column 0 holds the time, and columns 1 to n hold the state at that time.
			var rows = new TNumber[points + 1, n + 1];
			// args[4] holds the terms of the call D(t, x). Since "D(t, x)" becomes t, x, D, its
			// first two terms are taken as the time and state names. Each name must therefore be a
			// single term.
			SolveContext.Init(args[4][0], args[4][1], args[4], ref store);
			// A row is written before each call, so row 0 is the start state. The break after row
			// points makes exactly points calls. With points = 0, the loop breaks before the
			// division and gives a single row.
			for (int i = 0; ; i++)
			{
				rows[i, 0] = new TNumber(t, 1.0);
				for (int j = 0; j < n; j++) rows[i, j + 1] = new TNumber(y[j], 1.0);
				if (i == points) break;
				// Each end time is computed from t0, so rounding does not build up over the steps.
				// For example, t0 = 0, t1 = 2 and points = 4 give 0.5, 1, 1.5 and 2.
				double tEnd = t0 + (i + 1) * (t1 - t0) / points;
				// The arrays are pinned for the call so the routine can write through their
				// pointers. n, t, h and the other locals are already fixed, so their addresses are
				// taken directly.
				fixed (int* pipar = ipar, pkd = kd)
				fixed (double* py = y, pdpar = dpar)
					routine(pipar, &n, &t, &tEnd, py, &h, &hm, &ep, &tr, pdpar, pkd, &ierr);
				// A nonzero code throws, so the rows already computed are dropped and no result is
				// returned.
				if (ierr != 0) throw new InvalidOperationException("The ODE solver routine ended with error code " + ierr + ".");
			}
			// The table becomes mat terms, with the values row by row followed by the row and
			// column counts.
			terms = new TMatrix(rows).ToTerms();
			return true;
		}
	}

	public unsafe partial class rkm9st
	{
		/// <summary>
		/// The native entry point takes the rhs callback but no Jacobi callback.
		/// </summary>
		[DllImport(Solver.Library)]
		private static extern void dodesol_rkm9st(int* ipar, int* n, double* t, double* tEnd, double* y, Rhs rhs, double* h, double* hm, double* ep, double* tr, double* dpar, int* kd, int* ierr);

		public virtual bool ExpressionEvaluation(Term value, Term[][] args, ref Store store, ref Term[] terms)
		{
			return Solver.Solve(args, ref store, ref terms, (ipar, n, t, tEnd, y, h, hm, ep, tr, dpar, kd, ierr) => dodesol_rkm9st(ipar, n, t, tEnd, y, Solver.rhs, h, hm, ep, tr, dpar, kd, ierr));
		}
	}

	public unsafe partial class rkm9mkn
	{
		[DllImport(Solver.Library)]
		private static extern void dodesol_rkm9mkn(int* ipar, int* n, double* t, double* tEnd, double* y, Rhs rhs, double* h, double* hm, double* ep, double* tr, double* dpar, int* kd, int* ierr);

		public virtual bool ExpressionEvaluation(Term value, Term[][] args, ref Store store, ref Term[] terms)
		{
			return Solver.Solve(args, ref store, ref terms, (ipar, n, t, tEnd, y, h, hm, ep, tr, dpar, kd, ierr) => dodesol_rkm9mkn(ipar, n, t, tEnd, y, Solver.rhs, h, hm, ep, tr, dpar, kd, ierr));
		}
	}

	public unsafe partial class rkm9mka
	{
		/// <summary>
		/// This entry point also takes jacmat, so here the Jacobi matrix comes from the finite
		/// differences in Solver.Jacobi.
		/// </summary>
		[DllImport(Solver.Library)]
		private static extern void dodesol_rkm9mka(int* ipar, int* n, double* t, double* tEnd, double* y, Rhs rhs, Jacmat jacmat, double* h, double* hm, double* ep, double* tr, double* dpar, int* kd, int* ierr);

		public virtual bool ExpressionEvaluation(Term value, Term[][] args, ref Store store, ref Term[] terms)
		{
			return Solver.Solve(args, ref store, ref terms, (ipar, n, t, tEnd, y, h, hm, ep, tr, dpar, kd, ierr) => dodesol_rkm9mka(ipar, n, t, tEnd, y, Solver.rhs, Solver.jacmat, h, hm, ep, tr, dpar, kd, ierr));
		}
	}

	public unsafe partial class mk52lfn
	{
		[DllImport(Solver.Library)]
		private static extern void dodesol_mk52lfn(int* ipar, int* n, double* t, double* tEnd, double* y, Rhs rhs, double* h, double* hm, double* ep, double* tr, double* dpar, int* kd, int* ierr);

		public virtual bool ExpressionEvaluation(Term value, Term[][] args, ref Store store, ref Term[] terms)
		{
			return Solver.Solve(args, ref store, ref terms, (ipar, n, t, tEnd, y, h, hm, ep, tr, dpar, kd, ierr) => dodesol_mk52lfn(ipar, n, t, tEnd, y, Solver.rhs, h, hm, ep, tr, dpar, kd, ierr));
		}
	}

	public unsafe partial class mk52lfa
	{
		/// <summary>
		/// Like rkm9mka, this routine also receives the finite-difference Jacobi matrix.
		/// </summary>
		[DllImport(Solver.Library)]
		private static extern void dodesol_mk52lfa(int* ipar, int* n, double* t, double* tEnd, double* y, Rhs rhs, Jacmat jacmat, double* h, double* hm, double* ep, double* tr, double* dpar, int* kd, int* ierr);

		public virtual bool ExpressionEvaluation(Term value, Term[][] args, ref Store store, ref Term[] terms)
		{
			return Solver.Solve(args, ref store, ref terms, (ipar, n, t, tEnd, y, h, hm, ep, tr, dpar, kd, ierr) => dodesol_mk52lfa(ipar, n, t, tEnd, y, Solver.rhs, Solver.jacmat, h, hm, ep, tr, dpar, kd, ierr));
		}
	}
}
