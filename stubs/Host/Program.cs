// Example program standing in for the host: loads the plugin assemblies named on the command
// line, evaluates worksheet lines from standard input through them and prints the results.
// Not the host itself.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using SMath.Manager;
using SMath.Math;
using SMath.Math.Numeric;

static class Program
{
	static void Main(string[] paths)
	{
		var plugins = new List<IPluginHandleEvaluation>();
		foreach (string path in paths)
			foreach (Type type in Assembly.LoadFrom(path).GetTypes().Where(t => typeof(IPluginLowLevelEvaluation).IsAssignableFrom(t)))
			{
				var plugin = (IPluginHandleEvaluation)Activator.CreateInstance(type);
				plugin.Initialize();
				foreach (TermInfo info in plugin.TermsHandled) Console.WriteLine(info.Text + ": " + info.Description);
				plugins.Add(plugin);
			}
		var store = new Store();
		for (string line; (line = Console.ReadLine()) != null;)
		{
			if (line.Trim().Length == 0) continue;
			Console.WriteLine("> " + line);
			try
			{
				int assign = line.IndexOf(":=");
				Term[] terms = Converter.ToTerms(line.Substring(assign + (assign < 0 ? 1 : 2)));
				Term[] left = assign < 0 ? new Term[0] : Converter.ToTerms(line.Substring(0, assign));
				if (left.Length > 1)
				{
					store.AddDefinition(left.Last().Text, terms, left.Take(left.Length - 1).Select(t => t.Text).ToArray());
					continue;
				}
				terms = Decision.Preprocessing(Evaluate(terms, plugins, ref store), ref store);
				if (left.Length == 1)
				{
					store.AddDefinition(left[0].Text, terms);
					continue;
				}
				Console.WriteLine("  terms: " + string.Join(" ", terms.Select(t => t.Type == TermType.Function ? t.Text + "/" + t.ChildCount : t.Text)));
				Console.WriteLine("  value: " + Value(terms, store));
			}
			catch (Exception e)
			{
				Console.WriteLine("  " + e.Message);
			}
		}
		foreach (IPlugin plugin in plugins) plugin.Dispose();
	}

	/// <summary>Hands each call of a handled term to its plugin, one term array per argument.</summary>
	static Term[] Evaluate(Term[] terms, List<IPluginHandleEvaluation> plugins, ref Store store)
	{
		var output = new List<Term>();
		foreach (Term term in terms)
		{
			var plugin = plugins.FirstOrDefault(p => term.Type == TermType.Function && p.TermsHandled.Any(info => info.Text == term.Text));
			if (plugin == null)
			{
				output.Add(term);
				continue;
			}
			Term[][] args = Expression.PopArguments(output, term.ChildCount).Select(a => a.ToArray()).ToArray();
			Term[] result = null;
			((IPluginLowLevelEvaluation)plugin).ExpressionEvaluation(term, args, ref store, ref result);
			output.AddRange(result);
		}
		return output.ToArray();
	}

	static string Value(Term[] terms, Store store)
	{
		try
		{
			return Format(Expression.Calculate(terms, store).obj);
		}
		catch (Exception)
		{
			return "does not compute";
		}
	}

	static string Format(TObject value)
	{
		if (!(value is TMatrix matrix)) return value.ToDouble().ToString("G10", System.Globalization.CultureInfo.InvariantCulture);
		var rows = Enumerable.Range(0, matrix.unit.GetLength(0)).Select(i => string.Join(", ", Enumerable.Range(0, matrix.unit.GetLength(1)).Select(j => Format(matrix.unit[i, j].obj))));
		return "[" + string.Join("; ", rows) + "]";
	}
}
