/*
 * Declares what each solver function class implements: its worksheet term, a per-language
 * description, and expression and numeric evaluation.
 */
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
		/// Store and terms are passed by ref, so an implementation may replace them outright rather
		/// than only fill them.
		/// </summary>
		bool ExpressionEvaluation(Term value, Term[][] args, ref Store store, ref Term[] terms);

		bool NumericEvaluation(Term value, TNumber[] args, ref TNumber result);
	}
}
