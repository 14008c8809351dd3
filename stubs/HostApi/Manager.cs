// Stand-in for the host program's API (namespace SMath.Manager): only the members that the two
// plugins and the example host call. Not the host itself.
using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;

namespace SMath.Manager
{
	public enum TermType { Operand = 0, Operator = 1, Function = 3 }

	public enum ArgumentSections { NoSpaceBefore, EnterSpaceAfter, CanReturnList }

	public enum FunctionSections { None }

	/// <summary>One term of an expression in reverse Polish order: operands come before the
	/// operator or function that takes them, and ChildCount says how many it takes.</summary>
	public class Term
	{
		public Term(string text, TermType type, int childCount)
		{
			Text = text;
			Type = type;
			ChildCount = childCount;
		}

		public string Text { get; }
		public TermType Type { get; }
		public int ChildCount { get; }

		public override bool Equals(object obj) => obj is Term term && term.Text == Text && term.Type == Type && term.ChildCount == ChildCount;

		public override int GetHashCode() => Text.GetHashCode() ^ ChildCount;

		public override string ToString() => Type == TermType.Function ? Text + "(" : Text;
	}

	public static class Functions
	{
		public const string El = "el";
		public const string Mat = "mat";
	}

	public static class GlobalParams
	{
		/// <summary>The host's settings folder, ending in a path separator.</summary>
		public static string SettingsDirectory = AppDomain.CurrentDomain.BaseDirectory;
	}

	public class ArgumentInfo
	{
		public ArgumentInfo(ArgumentSections sections) { }
	}

	public class TermInfo
	{
		public TermInfo(string text, TermType type, string description, FunctionSections sections, bool visible, params ArgumentInfo[] arguments)
		{
			Text = text;
			Description = description;
		}

		public string Text { get; }
		public string Description { get; }
	}

	public class AssemblyInfo
	{
		public AssemblyInfo(string title, Version version, Guid guid) { }
	}

	public interface IPlugin
	{
		void Initialize();
		void Dispose();
	}

	public interface IPluginDependencies
	{
		AssemblyInfo[] Dependences { get; }
	}

	public interface IPluginHandleEvaluation : IPlugin, IPluginDependencies
	{
		TermInfo[] TermsHandled { get; }
	}

	/// <summary>Parses worksheet text: numbers, names, "quoted strings", + - * / ^, unary minus,
	/// brackets, calls f(a, b) and indexes x[i].</summary>
	public static class Converter
	{
		public static Term[] ToTerms(string text) => new Parser(text).Run();

		private class Parser
		{
			private static readonly Regex token = new Regex(@"\G(?:\d+\.?\d*(?:[eE][-+]?\d+)?|\.\d+|([A-Za-z_]\w*)|""[^""]*"")");
			private readonly string text;
			private readonly List<Term> output = new List<Term>();
			private int pos;

			public Parser(string text) => this.text = text;

			public Term[] Run()
			{
				Sum();
				if (Peek() != '\0') throw new FormatException("Unexpected '" + text[pos] + "' in " + text);
				return output.ToArray();
			}

			private char Peek()
			{
				while (pos < text.Length && char.IsWhiteSpace(text[pos])) pos++;
				return pos < text.Length ? text[pos] : '\0';
			}

			private bool Take(char c)
			{
				if (Peek() != c) return false;
				pos++;
				return true;
			}

			private void Expect(char c)
			{
				if (!Take(c)) throw new FormatException("'" + c + "' expected in " + text);
			}

			private void Operator(char c, int childCount) => output.Add(new Term(c.ToString(), TermType.Operator, childCount));

			private void Sum()
			{
				Product();
				for (char c = Peek(); c == '+' || c == '-'; c = Peek())
				{
					pos++;
					Product();
					Operator(c, 2);
				}
			}

			private void Product()
			{
				Unary();
				for (char c = Peek(); c == '*' || c == '/'; c = Peek())
				{
					pos++;
					Unary();
					Operator(c, 2);
				}
			}

			private void Unary()
			{
				if (Take('-'))
				{
					Unary();
					Operator('-', 1);
				}
				else
				{
					Postfix();
					if (Take('^'))
					{
						Unary();
						Operator('^', 2);
					}
				}
			}

			private void Postfix()
			{
				Primary();
				while (Take('['))
				{
					Sum();
					Expect(']');
					output.Add(new Term(Functions.El, TermType.Function, 2));
				}
			}

			private void Primary()
			{
				if (Take('('))
				{
					Sum();
					Expect(')');
					return;
				}
				Peek();
				Match match = token.Match(text, pos);
				if (!match.Success) throw new FormatException("Unexpected '" + (pos < text.Length ? text[pos] : ' ') + "' in " + text);
				pos += match.Length;
				if (match.Groups[1].Success && Take('('))
				{
					int count = 0;
					if (!Take(')'))
					{
						do
						{
							Sum();
							count++;
						} while (Take(','));
						Expect(')');
					}
					output.Add(new Term(match.Value, TermType.Function, count));
				}
				else
				{
					output.Add(new Term(match.Value, TermType.Operand, 0));
				}
			}
		}
	}
}
