// Stand-in for the host program's API (namespace SMath.Math): the worksheet's definitions and
// the evaluation of terms, with only the members that the two plugins and the example host call.
using System;
using System.Collections.Generic;
using System.Globalization;
using SMath.Manager;
using SMath.Math.Numeric;

namespace SMath.Math
{
	public interface IPluginLowLevelEvaluation
	{
		bool ExpressionEvaluation(Term root, Term[][] args, ref Store context, ref Term[] result);
	}

	/// <summary>The worksheet's definitions: names, and functions with named arguments.</summary>
	public class Store
	{
		private readonly Dictionary<string, KeyValuePair<string[], Term[]>> definitions = new Dictionary<string, KeyValuePair<string[], Term[]>>();

		public bool IsDefined(Term[] terms) => terms.Length == 1 && Find(terms[0], out _, out _);

		public void AddDefinition(string name, Term[] terms, params string[] arguments)
		{
			definitions[name] = new KeyValuePair<string[], Term[]>(arguments, terms);
		}

		internal bool Find(Term term, out string[] arguments, out Term[] terms)
		{
			bool found = definitions.TryGetValue(term.Text, out var definition);
			arguments = definition.Key;
			terms = definition.Value;
			return found && term.Type != TermType.Operator && arguments.Length == term.ChildCount;
		}
	}

	public static class Decision
	{
		/// <summary>Puts in the definitions of defined names and called defined functions, then
		/// gives the value's terms where it computes, else the terms.</summary>
		public static Term[] Preprocessing(Term[] terms, ref Store store)
		{
			var expanded = new List<Term>();
			Expand(terms, store, expanded);
			try
			{
				return Expression.Evaluate(expanded).obj.ToTerms();
			}
			catch (Exception)
			{
				return expanded.ToArray();
			}
		}

		internal static void Expand(IEnumerable<Term> terms, Store store, List<Term> output)
		{
			foreach (Term term in terms)
			{
				if (!store.Find(term, out string[] names, out Term[] definition))
				{
					output.Add(term);
					continue;
				}
				List<Term>[] arguments = Expression.PopArguments(output, term.ChildCount);
				var body = new List<Term>();
				foreach (Term item in definition)
				{
					int k = Array.IndexOf(names, item.Text);
					if (k >= 0 && item.Type == TermType.Operand) body.AddRange(arguments[k]);
					else body.Add(item);
				}
				Expand(body, store, output);
			}
		}
	}

	public static class Expression
	{
		/// <summary>Takes the last count argument subtrees off the end of terms.</summary>
		internal static List<Term>[] PopArguments(List<Term> terms, int count)
		{
			var arguments = new List<Term>[count];
			for (int k = count - 1; k >= 0; k--)
			{
				int start = terms.Count, need = 1;
				while (need > 0) need += terms[--start].ChildCount - 1;
				arguments[k] = terms.GetRange(start, terms.Count - start);
				terms.RemoveRange(start, terms.Count - start);
			}
			return arguments;
		}

		public static TNumber Calculate(Term[] terms, Store store)
		{
			var expanded = new List<Term>();
			Decision.Expand(terms, store, expanded);
			return Evaluate(expanded);
		}

		/// <summary>Computes terms whose definitions are already put in.</summary>
		internal static TNumber Evaluate(List<Term> expanded)
		{
			var stack = new Stack<TObject>();
			foreach (Term term in expanded)
			{
				var args = new TObject[term.ChildCount];
				for (int k = args.Length - 1; k >= 0; k--) args[k] = stack.Pop();
				stack.Push(Apply(term, args));
			}
			if (stack.Count != 1) throw new ArgumentException("The terms do not make one value.");
			return new TNumber(stack.Pop());
		}

		private static TObject Apply(Term term, TObject[] args)
		{
			if (term.Type == TermType.Operand)
				return new TDouble(double.Parse(term.Text, NumberStyles.Float, CultureInfo.InvariantCulture));
			if (term.Type == TermType.Function && term.Text == Functions.El && args.Length == 2)
				return ((TMatrix)args[0]).unit[(int)args[1].ToDouble() - 1, 0].obj;
			if (term.Type == TermType.Function && term.Text == Functions.Mat && args.Length > 2)
			{
				int rows = (int)args[args.Length - 2].ToDouble(), cols = (int)args[args.Length - 1].ToDouble();
				if (rows * cols + 2 != args.Length) throw new ArgumentException("mat needs rows*cols values.");
				var unit = new TNumber[rows, cols];
				for (int i = 0; i < rows * cols; i++) unit[i / cols, i % cols] = new TNumber(args[i]);
				return new TMatrix(unit);
			}
			if (term.Type != TermType.Operator) throw new NotSupportedException("Cannot compute " + term.Text);
			double x = args[0].ToDouble();
			if (args.Length == 1) return new TDouble(-x);
			double y = args[1].ToDouble();
			switch (term.Text)
			{
				case "+": return new TDouble(x + y);
				case "-": return new TDouble(x - y);
				case "*": return new TDouble(x * y);
				case "/": return new TDouble(x / y);
				default: return new TDouble(System.Math.Pow(x, y));
			}
		}
	}
}
