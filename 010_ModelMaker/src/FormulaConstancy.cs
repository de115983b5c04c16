using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using FenbeRo;

namespace ModelMaker {
    /// <summary>
    /// The answer to one question --- is this item the same number at every point in time? --- worked out
    /// by running the real parser over the whole model, not by looking at its formula.
    /// 
    /// Opt-in, because asking this means parsing the model. Only inside a
    /// Using (FormulaConstancy.Use(...)) block does TreatAsConstant ask the constancy analysis; outside
    /// one it reports the parser-computed flag.
    /// </summary>
    public sealed class FormulaConstancy {
        private readonly IProject _project;
        private readonly Dictionary<IEquationNode, bool> _constant;

        private FormulaConstancy(IProject project, Dictionary<IEquationNode, bool> constant, string unavailableReason) {
            _project = project;
            _constant = constant ?? new Dictionary<IEquationNode, bool>();
            UnavailableReason = unavailableReason;
        }

        /// <summary>
        /// AsyncLocal keeps the constancy per async flow, so a scope opened in one flow is not seen
        /// by work running in another, and awaited continuations inside a scope still see it.
        /// </summary>
        private static readonly AsyncLocal<FormulaConstancy> _inUse = new AsyncLocal<FormulaConstancy>();
        public static FormulaConstancy InUse { get { return _inUse.Value; } set { _inUse.Value = value; } }

        /// <summary>Used around a body of work that only ever asks about one model.</summary>
        public static IDisposable Use(FormulaConstancy constancy) {
            var scope = new Scope(InUse);
            InUse = constancy;
            return scope;
        }

        private sealed class Scope : IDisposable {
            private readonly FormulaConstancy _previous;
            private bool _disposed;
            public Scope(FormulaConstancy previous) { _previous = previous; }
            /// <summary>
            /// Restores whatever was in use before, so nested Use blocks unwind in order; a second
            /// Dispose does nothing, so it cannot undo an outer scope.
            /// </summary>
            public void Dispose() { if (_disposed) { return; } _disposed = true; InUse = _previous; }
        }

        /// <summary>
        /// The constancy in use when it was worked out for this very model; otherwise it is worked out
        /// afresh.
        /// </summary>
        public static FormulaConstancy InUseOrWorkOut(IProject project) {
            var current = InUse;
            // Matched by reference, not by equality, so an answer worked out for one project
            // object is never reused for another, even one with the same content.
            return current != null && ReferenceEquals(current._project, project) ? current : WorkOut(project);
        }

        /// <summary>
        /// The constancy being worked out when one is in use; the parser-computed flag in any other
        /// situation.
        /// </summary>
        public static bool TreatAsConstant(IEquationNode item) {
            var constancy = InUse;
            // Outside any scope this never parses; inside one, items the analysis skipped still
            // get their stored flag.
            return constancy != null ? constancy.IsConstantOrStoredFlag(item) : item.IsConstant;
        }

        public string UnavailableReason { get; }

        /// <summary>False when the model could not be worked out; UnavailableReason then says why.</summary>
        public bool Available { get { return UnavailableReason == null; } }

        public bool? IsConstant(IEquationNode item) {
            bool constant;
            // Null means no answer for this item, either because it was skipped or because it is
            // null; it never means "not constant".
            return item != null && _constant.TryGetValue(item, out constant) ? constant : (bool?)null;
        }

        /// <summary>IsConstant, or the parser-computed flag where this model said nothing about it.</summary>
        public bool IsConstantOrStoredFlag(IEquationNode item) {
            var answer = IsConstant(item);
            return answer ?? item.IsConstant;
        }

        public static FormulaConstancy WorkOut(IProject project) {
            if (project == null) {
                throw new ArgumentNullException(nameof(project));
            }

            // Two items both called 'x' cannot be told apart by the analysis; reported as such.
            var duplicate = project.EquationNodes()
                .GroupBy(x => x.Name ?? "", StringComparer.OrdinalIgnoreCase)
                .FirstOrDefault(g => g.Count() > 1);
            if (duplicate != null) {
                return new FormulaConstancy(project, null, "two items are both called '" + duplicate.Key + "'");
            }

            NativeParser parser;
            // Alerts stay off while parsing and the inheritance applier is put back in the finally
            // block, so a failed parse leaves both as they were.
            bool previous = UIGlobals.SuppressAlerts;
            IInheritanceApplier previousApplier = InheritanceApplier.Instance;
            try {
                UIGlobals.SuppressAlerts = true;
                parser = new NativeParser(project);
                parser.ParseFile(false);
            } catch (Exception x) {
                return new FormulaConstancy(project, null, "Openbox could not scan the model: " + x.Message);
            } finally {
                UIGlobals.SuppressAlerts = previous;
                InheritanceApplier.RestoreInstance(previousApplier);
            }
            // A parse that ran to the end but reported errors is still unavailable; the first
            // fatal error's message is used when there is one.
            if (parser.HadErrorsDuringParsing) {
                var problem = parser.ParseErrors.FirstOrDefault(p => p.Severity == Severity.CriticalError);
                return new FormulaConstancy(project, null, "Openbox could not scan the model: " + (problem == null ? "it has critical errors" : problem.Message));
            }

            var constant = new Dictionary<IEquationNode, bool>();
            foreach (var node in project.EquationNodes()) {
                var variable = parser.VariableOf(node);
                // Only inputs, placeholders, balances, sums of the above, and items with an
                // XLFunction are recorded; every other item falls back to its stored flag.
                if (variable == null ||
                    (!(variable.IsInput || variable.IsPlaceholder || variable.IsBalance || variable.IsSumOfAbove)
                        && variable.XLFunction == null)) {
                    continue;
                }
                try {
                    constant[node] = variable.IsConstant;
                } catch (Exception) {
                    // Left out: asking again falls back to the stored flag.
                }
            }
            // A null reason marks this result as available.
            return new FormulaConstancy(project, constant, null);
        }
    }
}
