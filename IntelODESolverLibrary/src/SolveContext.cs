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
	public  class SolveContext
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
			TMatrix tmatrix = new TMatrix(new TNumber[n, 1]);
			Term[] timeValue = new TNumber(t, 1.0).obj.ToTerms();
			for (int j = 0; j < n; j++)
			{
				tmatrix.unit.SetValue(new TNumber(x[j], 1.0), j, 0);
			}
			int num = 0;
			int i = terms.Length;
			List<Term> list = new List<Term>();
			while (num < i)
			{
				Term term3 = terms[num];
				// The sequence x, index, El becomes the single state entry x[index], read with the
				// 1-based index as row index−1; num then skips past the index and El. An index
				// made of several terms does not match here, so x is replaced by the whole vector
				// instead.
				if (num < i - 2 && term3.Equals(stateTerm) && terms[num + 2].Equals(indexTerm))
				{
					Term[] array = new Term[]
					{
						terms[num + 1]
					};
					int num4 = (int)Expression.Calculate(array, store).obj.ToDouble();
					list.AddRange(tmatrix.unit[num4 - 1, 0].obj.ToTerms());
					num += 2;
				}
				else if (term3.Equals(stateTerm))
				{
					list.AddRange(tmatrix.ToTerms());
				}
				else if (term3.Equals(timeTerm))
				{
					list.AddRange(timeValue);
				}
				else
				{
					list.Add(term3);
				}
				num++;
			}
			Term[] array3 = Decision.Preprocessing(list.ToArray(), ref store);
			// The system must evaluate to a matrix with at least n rows, or the cast or the row
			// read fails.
			TMatrix tmatrix2 = (TMatrix)Expression.Calculate(array3, store);
			int k = 0;
			while (k < n)
			{
				dx[k] = tmatrix2.unit[k, 0].obj.ToDouble();
				k++;
			}
		}
		
	}
}
