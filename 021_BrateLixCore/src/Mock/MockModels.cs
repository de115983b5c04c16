/*
 * Builds two fixed solar PV model snapshots: SolarPv returns the base item list unedited, and
 * SolarPvV2 applies a deletion, an equation edit, a section move and one addition to a fresh copy.
 * Both go through BuildSnapshot, which fills each item's dependents from the other items'
 * precedents, numbers items within their section path, counts items per section for the shared
 * sheet layout, and gathers every item problem plus one report-level problem. Each call builds new
 * item, sheet and report objects, so edits made for one snapshot do not show up in another.
 */
using System;
using System.Collections.Generic;
using BrateLix.Core.Dto;

namespace BrateLix.Core.Mock
{
    // Canned solar PV model snapshots: a v1 baseline and an edited v2.
    //
    // Within every section path the items render densely in `order`
    // (1, 2, 3, ...) following their position in the item list, and
    // Section.ItemCount is the number of items in that section path.
    public static class MockModels
    {
        /// <summary>
        /// One section path in the shared layout with its flag strings; the path must equal an
        /// item's SectionPath exactly for that item to be counted.
        /// </summary>
        private sealed class SectionDef
        {
            public readonly string Path;
            public readonly string[] Flags;

            public SectionDef(string path, string[] flags)
            {
                this.Path = path;
                this.Flags = flags;
            }
        }

        /// <summary>
        /// A sheet name, its flags and its sections in display order; BuildSheets walks these in
        /// array order.
        /// </summary>
        private sealed class SheetDef
        {
            public readonly string Name;
            public readonly string[] Flags;
            public readonly SectionDef[] Sections;

            public SheetDef(string name, string[] flags, SectionDef[] sections)
            {
                this.Name = name;
                this.Flags = flags;
                this.Sections = sections;
            }
        }

        // Sheet order and flag sets, shared by v1 and v2.
        private static readonly SheetDef[] SheetLayout = new[]
        {
            new SheetDef("Unallocated", new string[0], new[]
            {
                new SectionDef("Unallocated", new[] { "unallocated" }),
            }),
            new SheetDef("Inputs", new string[0], new[]
            {
                new SectionDef("Inputs", new[] { "inputs_group" }),
                new SectionDef("Inputs.Debt", new string[0]),
                new SectionDef("Inputs.Model constants", new[] { "model_constants" }),
            }),
            new SheetDef("Time", new string[0], new[]
            {
                new SectionDef("Time.Parameters", new[] { "time_and_flags" }),
            }),
            new SheetDef("Ops", new string[0], new[]
            {
                new SectionDef("Ops.Revenue", new string[0]),
                new SectionDef("Ops.Tax", new string[0]),
            }),
            new SheetDef("RCF", new string[0], new[]
            {
                new SectionDef("RCF", new string[0]),
            }),
            new SheetDef("Checks", new string[0], new[]
            {
                new SectionDef("Checks", new[] { "checks_group" }),
            }),
        };

        /// <summary>
        /// Returns the base model of 24 items; its problem list holds the five item problems plus
        /// the report-level one.
        /// </summary>
        public static ModelSnapshot SolarPv()
        {
            return BuildSnapshot(BuildBaseItems());
        }

        // v2 = v1 plus a handful of realistic edits and one new item.
        public static ModelSnapshot SolarPvV2()
        {
            // A freshly built list, so the edits below cannot leak into SolarPv's items.
            var items = BuildBaseItems();

            // Delete an old/unused item.
            items.RemoveAll(i => i.Name == "Legacy tariff escalator");

            // Edit an item's equation: RCF repayment rate 0.3 -> 0.5.
            var repayment = items.Find(i => i.Name == "RCF repayment");
            // Find returns null if the name is absent; only the equation changes, and the
            // precedents still list Total revenue alone.
            if (repayment != null)
            {
                repayment.Equation = "MAX(0,[Total revenue]*0.5)";
            }

            // Move an item to another section by changing its section path.
            var daysPerQuarter = items.Find(i => i.Name == "Days per quarter");
            // The item keeps its place in the list, ahead of the Time items, so it becomes order 1
            // in Time.Parameters, pushing Financial close flag to 2 and Contract year number to 3,
            // while Quarters per year drops to 2 in Inputs.Model constants.
            if (daysPerQuarter != null)
            {
                daysPerQuarter.SectionPath = "Time.Parameters";
            }

            // Add a new item, so a diff can show a genuinely added item.
            items.Add(NewItem(
                name: "Working capital adjustment",
                kind: new[] { "formula" },
                sectionPath: "Ops.Tax",
                equation: "[Total revenue]*0.02",
                units: "USD 000S",
                isConstant: false,
                dimensions: null,
                precedents: new[] { "Total revenue" }));

            // The removal and addition leave the count at 24, but section counts shift:
            // Ops.Revenue 3 to 2, Ops.Tax 2 to 3, Inputs.Model constants 3 to 2 and
            // Time.Parameters 2 to 3. The problem list loses the unused-item note, giving five
            // entries.
            var snapshot = BuildSnapshot(items);

            return snapshot;
        }

        // Returns the un-numbered v1 item pile. `order` is filled later by
        // BuildSnapshot (a single running count per section path, in the
        // order items are laid out here).
        private static List<ItemDto> BuildBaseItems()
        {
            // Items are added grouped by sheet, but order numbers follow list position alone, so
            // where an item sits in this list, not which comment block it is under, decides its
            // order.
            var items = new List<ItemDto>();

            // --- Unallocated ---
            items.Add(NewItem("EBITDA", new[] { "input", "placeholder" },
                "Unallocated", null, "USD 000S", unitsValid: true, isConstant: false, dimensions: null, precedents: null,
                problems: new List<ProblemDto>
                {
                    NewProblem("info", "placeholders", "Unallocated", "EBITDA",
                        "Placeholder input; its value is filled in by report subtotals rather than an equation."),
                }));
            items.Add(NewItem("Net income", new[] { "input", "placeholder" },
                "Unallocated", null, "USD 000S", unitsValid: true, isConstant: false, dimensions: null, precedents: null,
                problems: new List<ProblemDto>
                {
                    NewProblem("info", "placeholders", "Unallocated", "Net income",
                        "Placeholder input; its value is filled in by report subtotals rather than an equation."),
                }));

            // --- Inputs ---
            items.Add(NewItem("Capex profile", new[] { "input" },
                "Inputs", null, "USD 000S", unitsValid: true, isConstant: false, dimensions: null, precedents: null,
                problems: null));
            // The optional arguments default here, so unitsValid is true, dimensions and
            // precedents are empty and problems is an empty list.
            items.Add(NewItem("Degradation rate", new[] { "input" },
                "Inputs", null, "% per year", isConstant: true));
            // Two value rows, one for each element of the Company array defined in BuildModelInfo,
            // matching the item's Company dimension.
            items.Add(NewItem("Energy yield", new[] { "input" },
                "Inputs", null, "MWh", unitsValid: true, isConstant: false,
                dimensions: new[] { "Company" }, precedents: null, problems: null,
                values: new List<ItemValueDto>
                {
                    new ItemValueDto { Elements = new List<string> { "HoldCo" }, Values = new List<string> { "1200", "1180" } },
                    new ItemValueDto { Elements = new List<string> { "ProjectCo" }, Values = new List<string> { "950", "940" } },
                }));

            items.Add(NewItem("Opening RCF balance", new[] { "input" },
                "Inputs.Debt", null, "USD 000S", isConstant: true));
            items.Add(NewItem("RCF margin", new[] { "input" },
                "Inputs.Debt", null, "%", isConstant: true));
            items.Add(NewItem("Senior debt amount", new[] { "input" },
                "Inputs.Debt", null, "USD 000S", isConstant: true));

            items.Add(NewItem("Corporate income tax rate", new[] { "input" },
                "Inputs.Model constants", null, "%", isConstant: true));
            // SolarPvV2 finds this item by name to move it, so renaming it here makes that lookup
            // return null and the move is skipped.
            items.Add(NewItem("Days per quarter", new[] { "input" },
                "Inputs.Model constants", null, "days", isConstant: true));
            // Unit "1" is flagged as suspicious for a period-count constant.
            items.Add(NewItem("Quarters per year", new[] { "input" },
                "Inputs.Model constants", null, "1",
                unitsValid: false, isConstant: true, dimensions: null, precedents: null,
                problems: new List<ProblemDto>
                {
                    NewProblem("warning", "units", "Inputs.Model constants", "Quarters per year",
                        "Units \"1\" look suspicious for a period-count constant; expected a clearer unit label such as \"quarters\"."),
                }));

            // --- Time ---
            items.Add(NewItem("Financial close flag", new[] { "formula", "flag" },
                "Time.Parameters", "IF(PERIOD()=1,1,0)", "1"));
            items.Add(NewItem("Contract year number", new[] { "formula", "index" },
                "Time.Parameters", "IF(PERIOD()=1,1,BEG()+1)", "USD 000S"));

            // --- Ops ---
            items.Add(NewItem("Contracted revenue", new[] { "formula" },
                "Ops.Revenue", "[Energy yield]*(1-[Degradation rate])^[Contract year number]", "USD 000S",
                unitsValid: true, isConstant: false, dimensions: new[] { "Company" },
                precedents: new[] { "Energy yield", "Degradation rate", "Contract year number" }, problems: null));
            // LinkDependents gives this item the dependents Taxable income and RCF repayment, in
            // list order, plus Working capital adjustment in v2.
            items.Add(NewItem("Total revenue", new[] { "formula" },
                "Ops.Revenue", "SUM([Contracted revenue])", "USD 000S",
                unitsValid: true, isConstant: false, dimensions: null,
                precedents: new[] { "Contracted revenue" }, problems: null));

            // [Taxable income]'s equation deliberately mentions [Tax rate],
            // which is not a defined item, so it carries one undefined
            // reference problem.
            items.Add(NewItem("Taxable income", new[] { "formula" },
                "Ops.Tax", "([Total revenue]-[RCF interest due])*(1-[Tax rate])", "USD 000S",
                unitsValid: true, isConstant: false, dimensions: null,
                precedents: new[] { "Total revenue", "RCF interest due" },
                problems: new List<ProblemDto>
                {
                    new ProblemDto
                    {
                        // Built inline rather than with NewProblem because it also carries a
                        // Suggestion, which NewProblem does not set.
                        Severity = "error",
                        Check = "references",
                        Where = "Ops.Tax › [Taxable income]",
                        SectionPath = "Ops.Tax",
                        ItemName = "Taxable income",
                        Message = "Reference to undefined name [Tax rate]",
                        Suggestion = "Did you mean [Corporate income tax rate]?",
                    },
                }));
            items.Add(NewItem("Tax payable", new[] { "formula" },
                "Ops.Tax", "[Taxable income]*[Corporate income tax rate]", "USD 000S",
                precedents: new[] { "Taxable income", "Corporate income tax rate" }));
            // Listed after the Ops.Tax items but still in Ops.Revenue, so it takes order 3 there
            // after Contracted revenue and Total revenue; SolarPvV2 deletes it by name.
            items.Add(NewItem("Legacy tariff escalator", new[] { "formula", "unused" },
                "Ops.Revenue", "0.02", "% per year",
                unitsValid: true, isConstant: false, dimensions: null, precedents: null,
                problems: new List<ProblemDto>
                {
                    NewProblem("info", "unused", "Ops.Revenue", "Legacy tariff escalator",
                        "Item is not referenced by any other item's equation; consider removing it."),
                }));

            // --- RCF ---
            items.Add(NewItem("RCF drawdown", new[] { "formula" },
                "RCF", "IF([Financial close flag]=1,[Senior debt amount],0)", "USD 000S",
                precedents: new[] { "Financial close flag", "Senior debt amount" }));
            // Names RCF repayment, which is added later; that works because LinkDependents indexes
            // every item by name before linking.
            items.Add(NewItem("RCF balance", new[] { "formula", "balance" },
                "RCF", "IF([Financial close flag]=1,[Opening RCF balance],BEG()+[RCF drawdown]-[RCF repayment])", "USD 000S",
                precedents: new[] { "Financial close flag", "Opening RCF balance", "RCF drawdown", "RCF repayment" }));
            items.Add(NewItem("RCF repayment", new[] { "formula" },
                "RCF", "MAX(0,[Total revenue]*0.3)", "USD 000S",
                precedents: new[] { "Total revenue" }));
            items.Add(NewItem("RCF interest due", new[] { "formula" },
                "RCF", "[RCF balance]*[RCF margin]/4", "USD 000S",
                precedents: new[] { "RCF balance", "RCF margin" }));

            // --- Checks ---
            items.Add(NewItem("Balance sheet check", new[] { "formula", "check" },
                "Checks", "0*[RCF balance]+0*[Taxable income]", "USD 000S",
                precedents: new[] { "RCF balance", "Taxable income" }));
            items.Add(NewItem("Debt covenant alert", new[] { "formula", "alert" },
                "Checks", "IF([RCF balance]>[Senior debt amount],1,0)", "1",
                precedents: new[] { "RCF balance", "Senior debt amount" }));

            return items;
        }

        /// <summary>
        /// The item list passed in is the one stored in the snapshot, not a copy, after being
        /// changed in place with dependents and orders. Sheets are counted from it, while reports
        /// and model info are fixed and do not look at the items.
        /// </summary>
        private static ModelSnapshot BuildSnapshot(List<ItemDto> items)
        {
            // Both passes rewrite fields on every item, so they run here, after any edits by
            // SolarPvV2, rather than when items are created.
            LinkDependents(items);
            AssignOrders(items);

            var sheets = BuildSheets(items);
            var reports = BuildReports();
            var problems = CollectProblems(items);

            // ModelPath stays null and the encoding and its warning are fixed text, the same for
            // both versions.
            return new ModelSnapshot
            {
                ModelPath = null,
                Encoding = "windows-1252",
                Warnings = new List<string>
                {
                    "windows-1252 encoding detected; £ symbols normalised",
                },
                Model = BuildModelInfo(),
                Sheets = sheets,
                Reports = reports,
                Items = items,
                Problems = problems,
            };
        }

        /// <summary>
        /// Primary time is 80 quarters with a 12-month secondary axis; the one array, Company,
        /// supplies the elements used by Energy yield's values and dimension lists.
        /// </summary>
        private static ModelInfoDto BuildModelInfo()
        {
            return new ModelInfoDto
            {
                Duration = 80,
                TimePeriod = "Quarter",
                Secondary = new SecondaryTimeDto { Duration = 12, TimePeriod = "Month" },
                Arrays = new List<ArrayDto>
                {
                    new ArrayDto { Name = "Company", Elements = new List<string> { "HoldCo", "ProjectCo" } },
                },
            };
        }

        /// <summary>
        /// A single income statement report; the EBITDA line has a null marker, which is what the
        /// style problem in CollectProblems points at.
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
                        new ReportLineDto { Name = "Net income", Marker = "total" },
                    },
                },
            };
        }

        /// <summary>
        /// Copies references, not clones: the same ProblemDto objects appear both on their items
        /// and in this flat list, item problems first in item order and then the report problem.
        /// </summary>
        private static List<ProblemDto> CollectProblems(List<ItemDto> items)
        {
            var problems = new List<ProblemDto>();
            foreach (var item in items)
            {
                if (item.Problems == null)
                {
                    continue;
                }
                foreach (var problem in item.Problems)
                {
                    problems.Add(problem);
                }
            }

            // One seeded report-line check: "EBITDA" looks total-like by its
            // name but carries no <st> marker.
            problems.Add(new ProblemDto
            {
                Severity = "info",
                Check = "style",
                Where = "Income statement › [EBITDA]",
                Message = "Report line [EBITDA] looks like a subtotal but has no <st> marker",
            });

            return problems;
        }

        /// <summary>
        /// Each section's count is a full scan of all items for an exact path match; an item whose
        /// path is in no layout section is counted nowhere. In v1 the counts run 2, 3, 3, 3, 2, 3,
        /// 2, 4, 2 in layout order.
        /// </summary>
        private static List<SheetDto> BuildSheets(List<ItemDto> items)
        {
            var sheets = new List<SheetDto>();
            foreach (var sheetDef in SheetLayout)
            {
                // Flag arrays are copied into new lists so changes to a snapshot's sheets do not
                // reach the shared layout.
                var sheet = new SheetDto
                {
                    Name = sheetDef.Name,
                    Flags = new List<string>(sheetDef.Flags),
                    Sections = new List<SectionDto>(),
                };
                foreach (var sectionDef in sheetDef.Sections)
                {
                    int count = 0;
                    foreach (var item in items)
                    {
                        if (item.SectionPath == sectionDef.Path)
                        {
                            count++;
                        }
                    }
                    // Items stays null: sections only carry a count, and the items themselves live
                    // in the snapshot's Items list.
                    sheet.Sections.Add(new SectionDto
                    {
                        Path = sectionDef.Path,
                        Flags = new List<string>(sectionDef.Flags),
                        ItemCount = count,
                        Items = null,
                    });
                }
                sheets.Add(sheet);
            }
            return sheets;
        }

        // Within each section path the items are numbered densely 1..N in
        // the order they appear in `items`.
        private static void AssignOrders(List<ItemDto> items)
        {
            // Ordinal comparison, so section paths differing only in case get separate counters.
            var countBySection = new Dictionary<string, int>(StringComparer.Ordinal);
            foreach (var item in items)
            {
                int next;
                if (!countBySection.TryGetValue(item.SectionPath, out next))
                {
                    next = 0;
                }
                next++;
                countBySection[item.SectionPath] = next;
                // Example: the RCF items come in as drawdown, balance, repayment, interest due, so
                // they get orders 1 to 4; Inputs.Debt counts separately from Inputs because keys
                // match whole, not by prefix.
                item.Order = next;
            }
        }

        // Every item's `dependents` is the list of items whose `precedents`
        // include its own name.
        private static void LinkDependents(List<ItemDto> items)
        {
            // Cleared first so each list holds only links from the current items' precedents,
            // whatever it held before.
            foreach (var item in items)
            {
                item.Dependents = new List<string>();
            }

            // Built before any linking so a precedent that appears later in the list is still
            // found; if two items shared a name, the later one would receive the links.
            var byName = new Dictionary<string, ItemDto>(StringComparer.Ordinal);
            foreach (var item in items)
            {
                byName[item.Name] = item;
            }

            foreach (var item in items)
            {
                // Precedents must be non-null, which NewItem guarantees. Names matching no item
                // are skipped, and links come only from the explicit precedent lists, not from the
                // equations, so [Tax rate] in Taxable income's equation creates no link.
                foreach (var precedentName in item.Precedents)
                {
                    ItemDto precedent;
                    if (!byName.TryGetValue(precedentName, out precedent))
                    {
                        continue;
                    }
                    // Keeps a precedent listed twice on the same item from adding the dependent
                    // twice.
                    if (!precedent.Dependents.Contains(item.Name))
                    {
                        precedent.Dependents.Add(item.Name);
                    }
                }
            }
        }

        /// <summary>
        /// kind must be non-null because it is copied into a new list; null dimensions, precedents
        /// and problems become empty lists, while null values stays null. unitsValid defaults to
        /// true and every item gets the primary time axis.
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
                Order = null, // filled in by AssignOrders
                Equation = equation,
                Units = units,
                UnitsValid = unitsValid,
                IsConstant = isConstant,
                Dimensions = dimensions != null ? new List<string>(dimensions) : new List<string>(),
                TimeAxis = "primary",
                Precedents = precedents != null ? new List<string>(precedents) : new List<string>(),
                Dependents = new List<string>(), // filled in by LinkDependents
                Comment = null,
                Problems = problems ?? new List<ProblemDto>(),
                Values = values,
            };
        }

        /// <summary>
        /// Fills Where as the section, " › [", the item name and "]", e.g. "Unallocated ›
        /// [EBITDA]"; Suggestion and LineNumber stay null.
        /// </summary>
        private static ProblemDto NewProblem(string severity, string check, string sectionPath, string itemName, string message)
        {
            return new ProblemDto
            {
                Severity = severity,
                Check = check,
                Where = sectionPath + " › [" + itemName + "]",
                SectionPath = sectionPath,
                ItemName = itemName,
                Message = message,
            };
        }

        // Stable unique_id: lowercase, hyphen-joined, alphanumeric only,
        // with an "n-" prefix.
        private static string Slug(string name)
        {
            // name must be non-null. Letters and digits are kept after lowering, each run of other
            // characters becomes one hyphen and leading ones are dropped, so "RCF repayment" gives
            // "n-rcf-repayment"; unlike LibraryStore's Slugify, Unicode letters are kept.
            var builder = new System.Text.StringBuilder();
            bool lastWasSeparator = false;
            string lowered = name.ToLowerInvariant();
            for (int index = 0; index < lowered.Length; index++)
            {
                char c = lowered[index];
                if (char.IsLetterOrDigit(c))
                {
                    builder.Append(c);
                    lastWasSeparator = false;
                }
                else if (!lastWasSeparator && builder.Length > 0)
                {
                    builder.Append('-');
                    lastWasSeparator = true;
                }
            }
            // Removes the single hyphen a trailing run of non-alphanumerics leaves, so "Total
            // (net)" gives "total-net" rather than "total-net-".
            while (builder.Length > 0 && builder[builder.Length - 1] == '-')
            {
                builder.Length = builder.Length - 1;
            }
            return "n-" + (builder != null ? builder.ToString() : null);
        }
    }
}
