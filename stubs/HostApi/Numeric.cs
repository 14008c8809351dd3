// Stand-in for the host program's API (namespace SMath.Math.Numeric): numbers and matrices.
using System;
using System.Collections.Generic;
using System.Globalization;
using SMath.Manager;

namespace SMath.Math.Numeric
{
	public abstract class TObject
	{
		public abstract double ToDouble();
		public abstract Term[] ToTerms();
	}

	public class TDouble : TObject
	{
		private readonly double value;

		public TDouble(double value) => this.value = value;

		public override double ToDouble() => value;

		public override Term[] ToTerms() => new[] { new Term(value.ToString("R", CultureInfo.InvariantCulture), TermType.Operand, 0) };
	}

	public class TMatrix : TObject
	{
		public TNumber[,] unit;

		public TMatrix(TNumber[,] unit) => this.unit = unit;

		public override double ToDouble() => throw new InvalidCastException("A matrix is not a number.");

		/// <summary>The values row by row, the row and column counts, then mat.</summary>
		public override Term[] ToTerms()
		{
			var terms = new List<Term>();
			foreach (TNumber item in unit) terms.AddRange(item.obj.ToTerms());
			terms.Add(new Term(unit.GetLength(0).ToString(), TermType.Operand, 0));
			terms.Add(new Term(unit.GetLength(1).ToString(), TermType.Operand, 0));
			terms.Add(new Term(Functions.Mat, TermType.Function, unit.Length + 2));
			return terms.ToArray();
		}
	}

	public class TNumber
	{
		public TObject obj;

		public TNumber(TObject obj) => this.obj = obj;

		public TNumber(double numerator, double denominator) : this(new TDouble(numerator / denominator)) { }

		public static explicit operator TMatrix(TNumber number) => (TMatrix)number.obj;
	}
}
