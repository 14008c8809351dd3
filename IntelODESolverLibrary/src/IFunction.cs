using System.Runtime.InteropServices;
using SMath.Manager;
using SMath.Math;
using SMath.Math.Numeric;

namespace IntelODESolverLibrary
{
	public interface IFunction
	{
		Term Info { get; }

		TermInfo GetTermInfo(string lang);

		/// <summary>
		/// MarshalAs U1 passes this bool as a single byte across the interop boundary.
		/// </summary>
		[return: MarshalAs(UnmanagedType.U1)]
		bool ExpressionEvaluation(Term value, Term[][] args, ref Store store, ref Term[] terms);

		[return: MarshalAs(UnmanagedType.U1)]
		bool NumericEvaluation(Term value, TNumber[] args, ref TNumber result);
	}
}
