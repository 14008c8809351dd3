/*
 * Exposes the five native ODE solver functions to the host and passes each call on to the matching
 * one. Initialize builds one function object for each argument count listed in each class's
 * Arguments. It also keeps their English term infos for TermsHandled, so it must run before
 * TermsHandled, ExpressionEvaluation or Dispose. A call is matched on both name and argument
 * count.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using SMath.Manager;
using SMath.Math;

namespace IntelODESolverLibrary
{
	/// <summary>Hands the host's calls of the five ODE functions to them.</summary>
	public class ODESolverPlugin : IPluginLowLevelEvaluation, IPluginHandleEvaluation
	{
		private List<IFunction> functions;
		private TermInfo[] termInfos;

		public AssemblyInfo[] Dependences => new AssemblyInfo[0];

		public TermInfo[] TermsHandled => termInfos;

		public void Initialize()
		{
			functions = new List<IFunction>();
			functions.AddRange(rkm9st.Arguments.Select(count => new rkm9st(count)));
			functions.AddRange(rkm9mkn.Arguments.Select(count => new rkm9mkn(count)));
			functions.AddRange(rkm9mka.Arguments.Select(count => new rkm9mka(count)));
			functions.AddRange(mk52lfn.Arguments.Select(count => new mk52lfn(count)));
			functions.AddRange(mk52lfa.Arguments.Select(count => new mk52lfa(count)));
			termInfos = functions.Select(f => f.GetTermInfo("ENG")).ToArray();
		}

		public bool ExpressionEvaluation(Term root, Term[][] args, ref Store context, ref Term[] result)
		{
			// A call that matches no function gives false and leaves result as it was.
			IFunction function = functions.Find(f => f.Info.Text == root.Text && f.Info.ChildCount == root.ChildCount);
			return function != null && function.ExpressionEvaluation(root, args, ref context, ref result);
		}

		public void Dispose()
		{
			foreach (IDisposable function in functions) function.Dispose();
		}
	}
}
