/*
 * Registers an ODE solver function named "mk52lfa" with the SMath function interface: it supplies
 * the function's term, its help text and a five-argument layout. NumericEvaluation reports success
 * without computing a value, and disposal releases nothing.
 */
using System;
using SMath.Manager;
using SMath.Math;
using SMath.Math.Numeric;

namespace IntelODESolverLibrary
{
	public partial class mk52lfa : IFunction, IDisposable
	{
		static mk52lfa()
		{
			// A single entry, 5, which matches the five argument slots that GetTermInfo describes.
			Arguments = new int[] { 5 };
		}

		public virtual Term Info
		{
			get
			{
				return this.info;
			}
		}

		public mk52lfa(int childCount)
		{
			// The child count comes from the caller and is not checked against the 5 in Arguments.
			this.info = new Term("mk52lfa", TermType.Function, childCount);
		}

		public virtual TermInfo GetTermInfo(string lang)
		{
			string description = "A specialized routine for solving stiff ODE systems using the implicit method based on L-stable (5,2)-method with numerical or analytical computation of the Jacobi matrix. The user must provide a routine for this computation.";
			// One layout entry per argument, in order. Only the last one is marked as able to
			// return a list.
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
			// The result stays unchanged; only the success flag goes back to the caller.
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
			// A Dispose() call takes the managed branch, and any other path takes the unmanaged
			// one. Both release methods are empty.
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
