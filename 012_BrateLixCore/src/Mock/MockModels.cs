/*
 * Builds two in-memory model snapshots from one hand-built item list. SolarPv returns the base
 * list as it stands. SolarPvV2 edits a fresh copy of it: one item removed, one equation changed,
 * one item moved and one added. Both then pass through BuildSnapshot, which fills each item's
 * Dependents and Order, counts items per section against the fixed SheetLayout, attaches one fixed
 * report and flattens all problems into one list. Every call builds new objects, so callers may
 * change a returned snapshot without affecting later calls.
 */
using System;
using System.Collections.Generic;
using System.Text;
using BrateLix.Core.Dto;

namespace BrateLix.Core.Mock
{
    /// <summary>
    /// Hand-written mock model snapshots. The data mirrors a realistic
    /// "Solar PV (no term loan)" model: a header with sheets/sections/reports, and a flat,
    /// id-linked item list carrying equations, units, dependents, and problems.
    /// </summary>
    public static class MockModels
    {
        /// <summary>
        /// Builds a new list on each call, so no state is shared between snapshots.
        /// </summary>
        public static ModelSnapshot SolarPv()
        {
            var items = BuildBaseItems();
            return BuildSnapshot(items);
        }

        /// <summary>
        /// Starts from its own fresh base list, so these edits never leak into SolarPv. All edits
        /// happen before BuildSnapshot, so dependents, orders, section counts and the problem list
        /// reflect them.
        /// </summary>
        public static ModelSnapshot SolarPvV2()
        {
            var items = BuildBaseItems();

            // Drop the dependent-free "Legacy tariff escalator" item.
            items.RemoveAll(i => i.Name == "Legacy tariff escalator");

            // Rewire the RCF repayment equation.
            ItemDto repayment = items.Find(i => i.Name == "RCF repayment");
            // Find returns null when no item has the name; the check skips the edit instead of
            // throwing.
            if (repayment != null)
            {
                // Only the equation changes. Precedents still list just Total revenue, so the
                // dependent links come out the same as in the base snapshot.
                repayment.Equation = "MAX(0,[Total revenue]*0.5)";
            }

            // Move "Days per quarter" to the Time.Parameters section.
            ItemDto daysPerQuarter = items.Find(i => i.Name == "Days per quarter");
            // Moving changes counts and orders. Inputs.Model constants drops from 3 items to 2 and
            // Time.Parameters grows from 2 to 3. Because this item sits earlier in the list than
            // Financial close flag, it gets Order 1 in Time.Parameters, pushing Financial close
            // flag to 2 and Contract year number to 3.
            if (daysPerQuarter != null)
            {
                daysPerQuarter.SectionPath = "Time.Parameters";
            }

            // Add a new working-capital adjustment formula.
            items.Add(NewItem(
                name: "Working capital adjustment",
                kind: new[] { "formula" },
                sectionPath: "Ops.Tax",
                equation: "[Total revenue]*0.02",
                units: "USD 000S",
                unitsValid: true,
                isConstant: false,
                dimensions: null,
                precedents: new[] { "Total revenue" },
                problems: null,
                values: null));

            // Effects traced: Ops.Revenue counts 2 items instead of 3, and the removed item's
            // "unused" problem disappears, leaving 5 snapshot problems instead of 6. The new item
            // gets Order 3 in Ops.Tax, and Total revenue's dependents become [Taxable income, RCF
            // repayment, Working capital adjustment].
            return BuildSnapshot(items);
        }

        /// <summary>
        /// List order matters. It sets each item's Order within its section and the order in which
        /// names appear in Dependents. Items of a section need not be adjacent: Legacy tariff
        /// escalator sits after the Ops.Tax items but still counts as the third Ops.Revenue item.
        /// </summary>
        private static List<ItemDto> BuildBaseItems()
        {
            var items = new List<ItemDto>();

            // ---- Unallocated ----
            items.Add(NewItem(
                name: "EBITDA",
                kind: new[] { "input", "placeholder" },
                sectionPath: "Unallocated",
                equation: null,
                units: "USD 000S",
                unitsValid: true,
                isConstant: false,
                dimensions: null,
                precedents: null,
                problems: new List<ProblemDto>
                {
                    NewProblem(
                        severity: "info",
                        check: "placeholders",
                        sectionPath: "Unallocated",
                        itemName: "EBITDA",
                        message: "Placeholder input; its value is filled in by report subtotals rather than an equation.")
                },
                values: null));

            // Has no equation or precedents. The Income statement report in BuildReports gives its
            // line the "total" marker.
            items.Add(NewItem(
                name: "Net income",
                kind: new[] { "input", "placeholder" },
                sectionPath: "Unallocated",
                equation: null,
                units: "USD 000S",
                unitsValid: true,
                isConstant: false,
                dimensions: null,
                precedents: null,
                problems: new List<ProblemDto>
                {
                    NewProblem(
                        severity: "info",
                        check: "placeholders",
                        sectionPath: "Unallocated",
                        itemName: "Net income",
                        message: "Placeholder input; its value is filled in by report subtotals rather than an equation.")
                },
                values: null));

            // ---- Inputs ----
            items.Add(NewItem(
                name: "Capex profile",
                kind: new[] { "input" },
                sectionPath: "Inputs",
                equation: null,
                units: "USD 000S",
                unitsValid: true,
                isConstant: false,
                dimensions: null,
                precedents: null,
                problems: null,
                values: null));

            items.Add(NewItem(
                name: "Degradation rate",
                kind: new[] { "input" },
                sectionPath: "Inputs",
                equation: null,
                units: "% per year",
                unitsValid: true,
                isConstant: true,
                dimensions: null,
                precedents: null,
                problems: null,
                values: null));

            // The single dimension Company matches the Company array in BuildModelInfo. Each
            // ItemValueDto gives the values for one of its two elements, with two values each.
            items.Add(NewItem(
                name: "Energy yield",
                kind: new[] { "input" },
                sectionPath: "Inputs",
                equation: null,
                units: "MWh",
                unitsValid: true,
                isConstant: false,
                dimensions: new[] { "Company" },
                precedents: null,
                problems: null,
                values: new List<ItemValueDto>
                {
                    new ItemValueDto
                    {
                        // Values are strings, matching ItemValueDto.
                        Elements = new List<string> { "HoldCo" },
                        Values = new List<string> { "1200", "1180" }
                    },
                    new ItemValueDto
                    {
                        Elements = new List<string> { "ProjectCo" },
                        Values = new List<string> { "950", "940" }
                    }
                }));

            items.Add(NewItem(
                name: "Opening RCF balance",
                kind: new[] { "input" },
                sectionPath: "Inputs.Debt",
                equation: null,
                units: "USD 000S",
                unitsValid: true,
                isConstant: true,
                dimensions: null,
                precedents: null,
                problems: null,
                values: null));

            items.Add(NewItem(
                name: "RCF margin",
                kind: new[] { "input" },
                sectionPath: "Inputs.Debt",
                equation: null,
                units: "%",
                unitsValid: true,
                isConstant: true,
                dimensions: null,
                precedents: null,
                problems: null,
                values: null));

            items.Add(NewItem(
                name: "Senior debt amount",
                kind: new[] { "input" },
                sectionPath: "Inputs.Debt",
                equation: null,
                units: "USD 000S",
                unitsValid: true,
                isConstant: true,
                dimensions: null,
                precedents: null,
                problems: null,
                values: null));

            items.Add(NewItem(
                name: "Corporate income tax rate",
                kind: new[] { "input" },
                sectionPath: "Inputs.Model constants",
                equation: null,
                units: "%",
                unitsValid: true,
                isConstant: true,
                dimensions: null,
                precedents: null,
                problems: null,
                values: null));

            items.Add(NewItem(
                name: "Days per quarter",
                kind: new[] { "input" },
                sectionPath: "Inputs.Model constants",
                equation: null,
                units: "days",
                unitsValid: true,
                isConstant: true,
                dimensions: null,
                precedents: null,
                problems: null,
                values: null));

            // UnitsValid is false here, and the item carries a matching "units" warning; the flag
            // and the problem are set separately and must be kept in step by hand.
            items.Add(NewItem(
                name: "Quarters per year",
                kind: new[] { "input" },
                sectionPath: "Inputs.Model constants",
                equation: null,
                units: "1",
                unitsValid: false,
                isConstant: true,
                dimensions: null,
                precedents: null,
                problems: new List<ProblemDto>
                {
                    NewProblem(
                        severity: "warning",
                        check: "units",
                        sectionPath: "Inputs.Model constants",
                        itemName: "Quarters per year",
                        message: "Units \"1\" look suspicious for a period-count constant; expected a clearer unit label such as \"quarters\".")
                },
                values: null));

            // ---- Time.Parameters ----
            items.Add(NewItem(
                name: "Financial close flag",
                kind: new[] { "formula", "flag" },
                sectionPath: "Time.Parameters",
                equation: "IF(PERIOD()=1,1,0)",
                units: "1",
                unitsValid: true,
                isConstant: false,
                dimensions: null,
                precedents: null,
                problems: null,
                values: null));

            // The equation references no bracketed names, so precedents stay empty. After linking,
            // Contracted revenue is its only dependent.
            items.Add(NewItem(
                name: "Contract year number",
                kind: new[] { "formula", "index" },
                sectionPath: "Time.Parameters",
                equation: "IF(PERIOD()=1,1,BEG()+1)",
                units: "USD 000S",
                unitsValid: true,
                isConstant: false,
                dimensions: null,
                precedents: null,
                problems: null,
                values: null));

            // ---- Ops.Revenue ----
            items.Add(NewItem(
                name: "Contracted revenue",
                kind: new[] { "formula" },
                sectionPath: "Ops.Revenue",
                equation: "[Energy yield]*(1-[Degradation rate])^[Contract year number]",
                units: "USD 000S",
                unitsValid: true,
                isConstant: false,
                dimensions: new[] { "Company" },
                precedents: new[]
                {
                    "Energy yield",
                    "Degradation rate",
                    "Contract year number"
                },
                problems: null,
                values: null));

            // Dependents after linking: Taxable income and RCF repayment, in list order.
            items.Add(NewItem(
                name: "Total revenue",
                kind: new[] { "formula" },
                sectionPath: "Ops.Revenue",
                equation: "SUM([Contracted revenue])",
                units: "USD 000S",
                unitsValid: true,
                isConstant: false,
                dimensions: null,
                precedents: new[] { "Contracted revenue" },
                problems: null,
                values: null));

            // ---- Ops.Tax ----
            items.Add(NewItem(
                name: "Taxable income",
                kind: new[] { "formula" },
                sectionPath: "Ops.Tax",
                equation: "([Total revenue]-[RCF interest due])*(1-[Tax rate])",
                units: "USD 000S",
                unitsValid: true,
                isConstant: false,
                dimensions: null,
                precedents: new[]
                {
                    "Total revenue",
                    "RCF interest due"
                },
                problems: new List<ProblemDto>
                {
                    new ProblemDto
                    {
                        // Built inline rather than through NewProblem because it also carries a
                        // Suggestion. Where follows the same "section › [item]" form. The
                        // equation's [Tax rate] matches no item, so the precedents list only the
                        // two names that do.
                        Severity = "error",
                        Check = "references",
                        Where = "Ops.Tax › [Taxable income]",
                        SectionPath = "Ops.Tax",
                        ItemName = "Taxable income",
                        Message = "Reference to undefined name [Tax rate]",
                        Suggestion = "Did you mean [Corporate income tax rate]?"
                    }
                },
                values: null));

            // After linking, its only precedent, Taxable income, lists it as a dependent.
            items.Add(NewItem(
                name: "Tax payable",
                kind: new[] { "formula" },
                sectionPath: "Ops.Tax",
                equation: "[Taxable income]*[Corporate income tax rate]",
                units: "USD 000S",
                unitsValid: true,
                isConstant: false,
                dimensions: null,
                precedents: new[]
                {
                    "Taxable income",
                    "Corporate income tax rate"
                },
                problems: null,
                values: null));

            // No item lists it as a precedent, so LinkDependents leaves its Dependents empty,
            // matching its "unused" kind and info problem.
            items.Add(NewItem(
                name: "Legacy tariff escalator",
                kind: new[] { "formula", "unused" },
                sectionPath: "Ops.Revenue",
                equation: "0.02",
                units: "% per year",
                unitsValid: true,
                isConstant: false,
                dimensions: null,
                precedents: null,
                problems: new List<ProblemDto>
                {
                    NewProblem(
                        severity: "info",
                        check: "unused",
                        sectionPath: "Ops.Revenue",
                        itemName: "Legacy tariff escalator",
                        message: "Item is not referenced by any other item's equation; consider removing it.")
                },
                values: null));

            // ---- RCF ----
            items.Add(NewItem(
                name: "RCF drawdown",
                kind: new[] { "formula" },
                sectionPath: "RCF",
                equation: "IF([Financial close flag]=1,[Senior debt amount],0)",
                units: "USD 000S",
                unitsValid: true,
                isConstant: false,
                dimensions: null,
                precedents: new[]
                {
                    "Financial close flag",
                    "Senior debt amount"
                },
                problems: null,
                values: null));

            // It names RCF repayment, which comes later in the list. This still links because
            // LinkDependents builds its name map over all items before resolving any precedent.
            items.Add(NewItem(
                name: "RCF balance",
                kind: new[] { "formula", "balance" },
                sectionPath: "RCF",
                equation: "IF([Financial close flag]=1,[Opening RCF balance],BEG()+[RCF drawdown]-[RCF repayment])",
                units: "USD 000S",
                unitsValid: true,
                isConstant: false,
                dimensions: null,
                precedents: new[]
                {
                    "Financial close flag",
                    "Opening RCF balance",
                    "RCF drawdown",
                    "RCF repayment"
                },
                problems: null,
                values: null));

            // Its dependent after linking is RCF balance.
            items.Add(NewItem(
                name: "RCF repayment",
                kind: new[] { "formula" },
                sectionPath: "RCF",
                equation: "MAX(0,[Total revenue]*0.3)",
                units: "USD 000S",
                unitsValid: true,
                isConstant: false,
                dimensions: null,
                precedents: new[] { "Total revenue" },
                problems: null,
                values: null));

            // Its dependent after linking is Taxable income.
            items.Add(NewItem(
                name: "RCF interest due",
                kind: new[] { "formula" },
                sectionPath: "RCF",
                equation: "[RCF balance]*[RCF margin]/4",
                units: "USD 000S",
                unitsValid: true,
                isConstant: false,
                dimensions: null,
                precedents: new[]
                {
                    "RCF balance",
                    "RCF margin"
                },
                problems: null,
                values: null));

            // ---- Checks ----
            items.Add(NewItem(
                name: "Balance sheet check",
                kind: new[] { "formula", "check" },
                sectionPath: "Checks",
                equation: "0*[RCF balance]+0*[Taxable income]",
                units: "USD 000S",
                unitsValid: true,
                isConstant: false,
                dimensions: null,
                precedents: new[]
                {
                    "RCF balance",
                    "Taxable income"
                },
                problems: null,
                values: null));

            // Along with Balance sheet check, it adds to the dependents of RCF balance, which end
            // up as [RCF interest due, Balance sheet check, Debt covenant alert].
            items.Add(NewItem(
                name: "Debt covenant alert",
                kind: new[] { "formula", "alert" },
                sectionPath: "Checks",
                equation: "IF([RCF balance]>[Senior debt amount],1,0)",
                units: "1",
                unitsValid: true,
                isConstant: false,
                dimensions: null,
                precedents: new[]
                {
                    "RCF balance",
                    "Senior debt amount"
                },
                problems: null,
                values: null));

            // The caller receives a list nobody else holds, so SolarPvV2 can change it in place.
            return items;
        }

        /// <summary>
        /// Order matters: dependents and orders are set on the items before sheets count them, and
        /// problems are gathered last. CollectProblems adds the same ProblemDto objects, not
        /// copies, so an item's Problems and the snapshot's Problems share instances.
        /// </summary>
        private static ModelSnapshot BuildSnapshot(List<ItemDto> items)
        {
            // Populate dependents (reverse precedents) and item order.
            LinkDependents(items);
            AssignOrders(items);

            List<SheetDto> sheets = BuildSheets(items);
            List<ReportDto> reports = BuildReports();
            List<ProblemDto> problems = CollectProblems(items);

            // ModelPath stays null because no file is read; the encoding and its warning are fixed
            // text.
            return new ModelSnapshot
            {
                ModelPath = null,
                Encoding = "windows-1252",
                Warnings = new List<string> { "windows-1252 encoding detected; £ symbols normalised" },
                Model = BuildModelInfo(),
                Sheets = sheets,
                Reports = reports,
                Items = items,
                Problems = problems
            };
        }

        /// <summary>
        /// Fixed values: a primary Duration of 80 with TimePeriod Quarter, a secondary Duration of
        /// 12 with TimePeriod Month, and one Company array with elements HoldCo and ProjectCo.
        /// </summary>
        private static ModelInfoDto BuildModelInfo()
        {
            return new ModelInfoDto
            {
                Duration = 80,
                TimePeriod = "Quarter",
                Secondary = new SecondaryTimeDto
                {
                    Duration = 12,
                    TimePeriod = "Month"
                },
                Arrays = new List<ArrayDto>
                {
                    new ArrayDto
                    {
                        Name = "Company",
                        Elements = new List<string> { "HoldCo", "ProjectCo" }
                    }
                }
            };
        }

        /// <summary>
        /// One report section with four lines. EBITDA is the only line with a null marker, which
        /// CollectProblems reports as a style problem.
        /// </summary>
        private static List<ReportDto> BuildReports()
        {
            return new List<ReportDto>
            {
                new ReportDto
                {
                    Section = "Income statement",
                    Lines = new List<ReportLineDto>
                    {
                        new ReportLineDto { Name = "Total revenue", Marker = "link" },
                        new ReportLineDto { Name = "EBITDA", Marker = null },
                        new ReportLineDto { Name = "Taxable income", Marker = "link" },
                        new ReportLineDto { Name = "Net income", Marker = "total" }
                    }
                }
            };
        }

        /// <summary>
        /// Gathers item problems in list order, then appends one report-level problem. For example,
        /// the base list has 5 items with problems, giving 6 in total.
        /// </summary>
        private static List<ProblemDto> CollectProblems(List<ItemDto> items)
        {
            var problems = new List<ProblemDto>();
            foreach (ItemDto item in items)
            {
                // NewItem replaces a null problem list with an empty one, so this guard only
                // matters for items built some other way.
                if (item.Problems == null)
                {
                    continue;
                }
                foreach (ProblemDto problem in item.Problems)
                {
                    problems.Add(problem);
                }
            }

            // One extra INFO 'style' problem on a report line: "EBITDA" looks like a subtotal
            // but has no <st> marker.
            problems.Add(new ProblemDto
            {
                Severity = "info",
                Check = "style",
                Where = "Income statement › [EBITDA]",
                Message = "Report line [EBITDA] looks like a subtotal but has no <st> marker"
            });

            return problems;
        }

        /// <summary>
        /// Walks the fixed SheetLayout and, for each section, counts the items whose SectionPath
        /// equals its path exactly (ordinal, case-sensitive). For example, Inputs.Debt counts 3. An
        /// item whose section is not in the layout is counted nowhere.
        /// </summary>
        private static List<SheetDto> BuildSheets(List<ItemDto> items)
        {
            var sheets = new List<SheetDto>();

            foreach (SheetDef sheetDef in SheetLayout)
            {
                var sheet = new SheetDto
                {
                    Name = sheetDef.Name,
                    Flags = new List<string>(sheetDef.Flags),
                    Sections = new List<SectionDto>()
                };

                foreach (SectionDef sectionDef in sheetDef.Sections)
                {
                    int count = 0;
                    foreach (ItemDto item in items)
                    {
                        if (item.SectionPath == sectionDef.Path)
                        {
                            count++;
                        }
                    }

                    // Flags are copied into new lists so the DTOs never share the static layout
                    // arrays. Items stays null, so only counts are sent and the field is dropped
                    // when serialized.
                    sheet.Sections.Add(new SectionDto
                    {
                        Path = sectionDef.Path,
                        Flags = new List<string>(sectionDef.Flags),
                        ItemCount = count,
                        Items = null
                    });
                }

                sheets.Add(sheet);
            }

            return sheets;
        }

        /// <summary>
        /// Assigns a 1-based Order to each item within its own section, in list order.
        /// </summary>
        private static void AssignOrders(List<ItemDto> items)
        {
            // Keeps one running counter per section path. For example, the three Inputs.Debt items
            // get Orders 1, 2 and 3. SectionPath is a dictionary key, so it must not be null.
            var counters = new Dictionary<string, int>();
            foreach (ItemDto item in items)
            {
                int next;
                if (!counters.TryGetValue(item.SectionPath, out next))
                {
                    next = 0;
                }
                next += 1;
                counters[item.SectionPath] = next;
                item.Order = next;
            }
        }

        /// <summary>
        /// First resets every Dependents list so it reflects only the current precedents. Then it
        /// maps names to items, where a later duplicate name would replace an earlier one. Finally
        /// it adds each consumer to every precedent it names. Names that match no item, such as an
        /// undefined one, are ignored, and the Contains check stops a repeated precedent from
        /// adding the consumer twice. Precedents must be non-null, which NewItem ensures.
        /// </summary>
        private static void LinkDependents(List<ItemDto> items)
        {
            foreach (ItemDto item in items)
            {
                item.Dependents = new List<string>();
            }

            var byName = new Dictionary<string, ItemDto>();
            foreach (ItemDto item in items)
            {
                byName[item.Name] = item;
            }

            foreach (ItemDto consumer in items)
            {
                foreach (string precedent in consumer.Precedents)
                {
                    ItemDto found;
                    if (byName.TryGetValue(precedent, out found))
                    {
                        if (!found.Dependents.Contains(consumer.Name))
                        {
                            found.Dependents.Add(consumer.Name);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Copies the arrays into fresh lists and turns null dimensions, precedents and problems
        /// into empty lists, but leaves Values null when none are given, so it is omitted from the
        /// JSON. Order stays null until AssignOrders runs, and TimeAxis is always "primary".
        /// </summary>
        private static ItemDto NewItem(
            string name,
            string[] kind,
            string sectionPath,
            string equation,
            string units,
            bool unitsValid = true,
            bool isConstant = false,
            string[] dimensions = null,
            string[] precedents = null,
            List<ProblemDto> problems = null,
            List<ItemValueDto> values = null)
        {
            return new ItemDto
            {
                Name = name,
                UniqueId = Slug(name),
                Kind = new List<string>(kind),
                SectionPath = sectionPath,
                Order = null,
                Equation = equation,
                Units = units,
                UnitsValid = unitsValid,
                IsConstant = isConstant,
                Dimensions = dimensions != null ? new List<string>(dimensions) : new List<string>(),
                TimeAxis = "primary",
                Precedents = precedents != null ? new List<string>(precedents) : new List<string>(),
                Dependents = new List<string>(),
                Comment = null,
                Problems = problems ?? new List<ProblemDto>(),
                Values = values
            };
        }

        /// <summary>
        /// Builds Where as "section › [item]". Suggestion is left null.
        /// </summary>
        private static ProblemDto NewProblem(
            string severity,
            string check,
            string sectionPath,
            string itemName,
            string message)
        {
            return new ProblemDto
            {
                Severity = severity,
                Check = check,
                Where = sectionPath + " › [" + itemName + "]",
                SectionPath = sectionPath,
                ItemName = itemName,
                Message = message
            };
        }

        /// <summary>
        /// Example: "Working capital adjustment" becomes "working-capital-adjustment" and then
        /// "n-working-capital-adjustment". Leading symbols are skipped because a dash is only added
        /// after some text, and each run of symbols becomes one dash. char.IsLetterOrDigit keeps
        /// non-ASCII letters, unlike LibraryStore.Slugify. Names that differ only in punctuation
        /// get the same id.
        /// </summary>
        private static string Slug(string name)
        {
            var sb = new StringBuilder();
            bool lastWasDash = false;
            string lower = name.ToLowerInvariant();
            for (int i = 0; i < lower.Length; i++)
            {
                char c = lower[i];
                if (char.IsLetterOrDigit(c))
                {
                    sb.Append(c);
                    lastWasDash = false;
                }
                else if (!lastWasDash && sb.Length > 0)
                {
                    sb.Append('-');
                    lastWasDash = true;
                }
            }
            // Drops a trailing dash left by symbols at the end of the name, e.g. "Net income)"
            // gives "net-income".
            while (sb.Length > 0 && sb[sb.Length - 1] == '-')
            {
                sb.Length--;
            }
            // The prefix is always added, so an all-symbol name still yields "n-".
            return "n-" + sb;
        }

        /// <summary>
        /// Fixed sheets and section paths that BuildSheets walks in this order. Items join a
        /// section only by an exact SectionPath match, so a new section path must be added here for
        /// its items to be counted.
        /// </summary>
        private static readonly SheetDef[] SheetLayout = new[]
        {
            new SheetDef(
                name: "Unallocated",
                flags: new string[0],
                sections: new[]
                {
                    new SectionDef("Unallocated", new[] { "unallocated" })
                }),
            new SheetDef(
                name: "Inputs",
                flags: new string[0],
                sections: new[]
                {
                    new SectionDef("Inputs", new[] { "inputs_group" }),
                    new SectionDef("Inputs.Debt", new string[0]),
                    new SectionDef("Inputs.Model constants", new[] { "model_constants" })
                }),
            new SheetDef(
                name: "Time",
                flags: new string[0],
                sections: new[]
                {
                    new SectionDef("Time.Parameters", new[] { "time_and_flags" })
                }),
            new SheetDef(
                name: "Ops",
                flags: new string[0],
                sections: new[]
                {
                    new SectionDef("Ops.Revenue", new string[0]),
                    new SectionDef("Ops.Tax", new string[0])
                }),
            new SheetDef(
                name: "RCF",
                flags: new string[0],
                sections: new[]
                {
                    new SectionDef("RCF", new string[0])
                }),
            new SheetDef(
                name: "Checks",
                flags: new string[0],
                sections: new[]
                {
                    new SectionDef("Checks", new[] { "checks_group" })
                })
        };

        /// <summary>
        /// Holds its arrays by reference; BuildSheets copies the flags before putting them in a
        /// DTO.
        /// </summary>
        private sealed class SheetDef
        {
            public readonly string Name;
            public readonly string[] Flags;
            public readonly SectionDef[] Sections;

            public SheetDef(string name, string[] flags, SectionDef[] sections)
            {
                Name = name;
                Flags = flags;
                Sections = sections;
            }
        }

        /// <summary>
        /// One section path and its flags, matched against ItemDto.SectionPath.
        /// </summary>
        private sealed class SectionDef
        {
            public readonly string Path;
            public readonly string[] Flags;

            public SectionDef(string path, string[] flags)
            {
                Path = path;
                Flags = flags;
            }
        }
    }
}
