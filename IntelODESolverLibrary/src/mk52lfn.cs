/*
 * Declares the SMath function "mk52lfn". It provides the function term, a description and the
 * layout for five arguments. Numeric evaluation returns true without touching the result, and the
 * dispose methods release nothing.
 */
using System;
using SMath.Manager;
using SMath.Math;
using SMath.Math.Numeric;

namespace IntelODESolverLibrary
{
	public partial class mk52lfn : IFunction, IDisposable
	{
		static mk52lfn()
		{
			// Five expected arguments, the same count as the ArgumentInfo array in GetTermInfo.
			Arguments = new int[] { 5 };
		}

		public virtual Term Info
		{
			get
			{
				return this.info;
			}
		}

		public mk52lfn(int childCount)
		{
			// The name is fixed and the child count is taken as passed, with no range check.
			this.info = new Term("mk52lfn", TermType.Function, childCount);
		}

		public virtual TermInfo GetTermInfo(string lang)
		{
			string description = "A specialized routine for solving stiff ODE systems using the implicit method based on L-stable (5,2)-method with the numerical Jacobi matrix, which is computed by the routine.";
			// Layout flags for the five arguments. The first argument allows no leading space, and
			// the final one may return a list.
			ArgumentInfo[] arguments = new ArgumentInfo[]
			{
				new ArgumentInfo(ArgumentSections.NoSpaceBefore),
				new ArgumentInfo(ArgumentSections.EnterSpaceAfter),
				new ArgumentInfo(ArgumentSections.EnterSpaceAfter),
				new ArgumentInfo(ArgumentSections.EnterSpaceAfter),
				new ArgumentInfo(ArgumentSections.CanReturnList)
			};
			return new TermInfo(this.info.Text, this.info.Type, description, FunctionSections.None, true, arguments);
		}

		public virtual bool NumericEvaluation(Term value, TNumber[] args, ref TNumber result)
		{
			// Always reports success and assigns nothing to result.
			return true;
		}

		private void ReleaseManaged()
		{
		}

		private void ReleaseUnmanaged()
		{
		}

		protected virtual void Dispose(bool disposing)
		{
			// Dispose(true) reaches ReleaseManaged. Any call with false reaches ReleaseUnmanaged,
			// and both are no-ops.
			if (disposing)
			{
				this.ReleaseManaged();
			}
			else
			{
				this.ReleaseUnmanaged();
			}
		}

		public void Dispose()
		{
			this.Dispose(true);
			GC.SuppressFinalize(this);
		}

		private Term info;

		public static int[] Arguments;
	}
}
