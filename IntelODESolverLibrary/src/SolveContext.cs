using System;
using System.Collections.Generic;
using SMath.Manager;
using SMath.Math;
using SMath.Math.Numeric;

namespace IntelODESolverLibrary
{
	/// <summary>
	/// All state is static, so only one solve can run at a time, and Init must run before the
	/// native solver calls Functions.
	/// </summary>
	public class SolveContext
	{
		public static Store store;
		public static Term[] system;
		public static Term t;
		public static Term x;
		
		
		public static void Init(Term t, Term x, Term[] system, ref Store store)
		{
			SolveContext.t = t;
			SolveContext.x = x;
			SolveContext.system = system;
			SolveContext.store = store;
		}
		
		
		public static unsafe void Functions(int n, double t, double* x, double* dx)
		{
			Store store = SolveContext.store;
			Term[] terms = SolveContext.system;
			Term timeTerm = SolveContext.t;
			Term stateTerm = SolveContext.x;
			Term indexTerm = new Term(SMath.Manager.Functions.El, TermType.Function, 2);
			TMatrix state = new TMatrix(new TNumber[n, 1]);
			Term[] timeValue = new TNumber(t, 1.0).obj.ToTerms();
			for (int j = 0; j < n; j++)
			{
				state.unit.SetValue(new TNumber(x[j], 1.0), j, 0);
			}
			int pos = 0;
			int length = terms.Length;
			List<Term> list = new List<Term>();
			while (pos < length)
			{
				Term term = terms[pos];
				// The sequence x, index, El becomes the single state entry x[index], read with the
				// 1-based index as row index−1; pos then skips past the index and El. An index
				// made of several terms does not match here, so x is replaced by the whole vector
				// instead.
				if (pos < length - 2 && term.Equals(stateTerm) && terms[pos + 2].Equals(indexTerm))
				{
					int index = (int)Expression.Calculate(new Term[] { terms[pos + 1] }, store).obj.ToDouble();
					list.AddRange(state.unit[index - 1, 0].obj.ToTerms());
					pos += 2;
				}
				else if (term.Equals(stateTerm))
				{
					list.AddRange(state.ToTerms());
				}
				else if (term.Equals(timeTerm))
				{
					list.AddRange(timeValue);
				}
				else
				{
					list.Add(term);
				}
				pos++;
			}
			Term[] expanded = Decision.Preprocessing(list.ToArray(), ref store);
			// The system must evaluate to a matrix with at least n rows, or the cast or the row
			// read fails.
			TMatrix derivatives = (TMatrix)Expression.Calculate(expanded, store);
			int k = 0;
			while (k < n)
			{
				dx[k] = derivatives.unit[k, 0].obj.ToDouble();
				k++;
			}
		}
		
	}
}
