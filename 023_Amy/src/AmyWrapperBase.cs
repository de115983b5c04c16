/*
 * Holds the prompt text and shared bookkeeping for an AI modelling assistant whose role is set by
 * an AmyType fixed at construction. amySystemPrompt and InitialAmyGreeting switch on that type to
 * pick a role prompt and an opening message, and most roles get the shared formula-writing
 * instructions appended. Subclasses make the model calls through the abstract members. They pass
 * streamed text to OnNewCompletionText, which batches it before raising NewCompletionText, and
 * their token counters feed CostSoFar through the per-token prices they define. Text from an
 * uploaded file or the open project is fetched on demand by raising UploadRequested or
 * CurrentProjectRequested and reading whatever a handler wrote into the event args.
 */
using FenbeRo;
using OpenAI_API;
using OpenAI_API.Completions;
using OpenAI_API.Models;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;


namespace Amy
{
    /// <summary>
    /// Abstract base for the assistant wrappers. The constructor is internal, so every concrete
    /// subclass must live in the same assembly. Subclasses provide the model calls, the
    /// conversation history and the token prices, and this class provides the prompts, the
    /// greeting, cost totals and the event plumbing.
    /// </summary>
    public abstract class AmyWrapperBase
    {
        /// <summary>
        /// Selects which system prompt and greeting are used. It is assigned only in the
        /// constructor, so a wrapper keeps one role for its whole life.
        /// </summary>
        public AmyType AmyType { get;private set; }

        /// <summary>
        /// Role prompt for building a model from a call transcript. amySystemPrompt returns it on
        /// its own, without openboxFormulaTraining appended. The formula rules for this role come
        /// separately through FormulaTrainingTranscript.
        /// </summary>
        protected const string amyFromTranscriptSystemPrompt1 =
            "You are an expert financial modeller. Your job is to build a financial model " +
            "based on the transcript of a call with the person who is going to use the model.\n" +
            "It is really important that financial models are a close match to the requirements in the transcript. " +
            "Give a response that uses the information in the transcript - don't just give a generic answer. \n" +
            "You should also feel free to use your expertise to comment on assumptions or anything else that the person might say. " +
            "The comments should be constructive, helpful and focus on issues which need to be clarified, or on aspects of the transcript which seem unusual or inconsistent.";

        /// <summary>
        /// Role prompt for reviewing an existing model against a summary of requirements. It asks
        /// for suggested formulas in the bracketed [Name] = expression style, and for checks on
        /// double counting.
        /// </summary>
        protected const string amyReviewSystemPrompt =
            "You are an expert financial modeller. Your job is to review a model that a co-worker has created, and identify any possible issues. " +
            "You will be provided with the model formulas, in a format to be described shortly, and a summary of what the model is required to do." +
            "You should comment on any areas where the model does not do something that it should, " +
            "or where it does something that is inconsistent with the summary of requirements. " +
            "The comments should be constructive, helpful and focus on issues which need to be clarified, " +
            "or on aspects of the transcript which seem unusual or inconsistent.\n" +
            "For each comment, if it makes sense, suggest one or more new or updated formulas. For example, if you comment that operating costs should have inflation applied, suggest a formula like " +
            "[Operating costs] = [Base operating costs] * [Inflation factor].\n" +
            "You should also check for double counting. Suppose for example the model has [Staff costs] which are added to [Cost of sales] but also to [Operating cost]. " +
            "Suggest that it should only be added to one, and if you can, try to suggest corrected formulas.";


        /// <summary>
        /// Role prompt for building from a document. It sets the reply format for extracted
        /// figures: [name] = value, numerals instead of words, and one value per period inside
        /// curly brackets for series. For example, 500 for three years and then 1000 for four gives
        /// {500,500,500,1000,1000,1000,1000}.
        /// </summary>
        protected const string amyFromDocumentSystemPrompt =
            "You are an expert financial modeller. Your job is to build a financial model " +
            "based on a document or user requirements." +
                "It is really important that financial models are a close match to the requirements in the document. " +
            "Give a response that uses the information in the document - don't just give a generic answer. \n" +
            "When you write formulas for the model you will tailor them to the specific requirements of the document. " +
            "Sometimes, the document will not give much detail, but your formulas will be as specific as possible. " +
            "You will NOT tell the user that they need to do this task themselves. This is really important. " +
            "If something is not provided in the document, it is OK to include a placeholder in your formulas.\n" +
            "The user can ask for various things. They might ask for a document summary, which you should respond to by giving a one page summary of what the document is about, including key points." +
            "They might ask for values or figures from the document. You should report them in the following format: [name] = <value>. Here are some examples: \n" +
            "[Construction cost] = 1,000,000 \n " +
            "[Sales last year] = 15,000 \n " +
            "[Price per tonne] = 12.54 \n" +
            "Always write values as numbers not as words e.g. write 35 not thirty-five. \n" +
            "Where there are values for a range of time periods, list them in {curly brackets}, one value per time period. " +
            "For example, if the document says that Sales are 500 for the first three years. and 1000 for the next 4 years, then write [Sales] = {500,500,500,1000,1000,1000,1000}. \n" +
            "They might also ask for formulas to model the logic described in the document.  You should write formulas that closely reflect what the document says.\r\n";
        /// <summary>
        /// Shared instructions appended to every role prompt except the transcript one. Together
        /// they define the formula dialect: bracketed names, no literal numbers except 0 or 1, the
        /// DELAY, PASTVALUES, FUTUREVALUES, BEG, ALLVALUES and PREVIOUSVALUE functions, the BEG() +
        /// inflows - outflows balance form, and the five flag patterns. They also fix the markers
        /// the rest of the program can look for in replies: formulas wrapped in
        /// &lt;f&gt;&lt;/f&gt;, units in {curly brackets}, and report line lists wrapped in
        /// &lt;r&gt;&lt;/r&gt;.
        /// </summary>
        protected const string openboxFormulaTraining =
            "The formulas you write will be in Excel format. There is no need to show the formulas in any other format. " +
            "Call them \"Openbox formulas\" not \"Excel formulas\"." +
            "When you give the user a formula, use named ranges instead of cell references. But instead of standard named ranges, " +
            "use text with square brackets around it. There is no need for asterisks or escape characters beside these brackets." +
            "Also, do not replace spaces with underscores.\n" +
            "For example here's a simple formula for revenue: [Revenue] = [Sales] * [Price]. The square brackets are really important, don't forget them." +
            "Also, don't use the phrase 'named ranges'. Say 'calculation blocks' instead.\n " +

            "Never put numbers into a formula. Always make a separate named range for them e.g. write [Days in year] instead of 365. Give me brief explanations of the formulas. " +
            "When responding, always go step by step. Create as many new named ranges as you need to, and break down a complex task into smaller, simpler sub-tasks and formulas." +
            "The formulas can be based on user instructions or on documents that the user uploads to you. \r\n" +

            " Now formulas often include functions. " +
            "You can include any Excel function you like, such as MAX, MIN, EOMONTH and so on. There are also some other functions you can use, which I will tell you about now.\n" +
            "Here's one: DELAY. DELAY([Item],[Length of delay],[Value before delay]) gives the value of [Item] from [length of delay] periods ago. " +
            "[Value before delay] is where the delayed value would be before period 0. For example, DELAY([Capex],12,0) returns the value of capex from 12 periods ago.\n" +
            "Here's another function: PASTVALUES. The syntax is PASTVALUES([Item],[Include current period],[Number of periods to include[). [Include current period] is 1 if you want to include it or 0 otherwise. " +
            "The [Number of periods to include] argument is optional. " +
            "If you leave it out, it includes all past periods. For example PASTVALUES([Revenue],1) gives the current value of revenue and all previous values. PASTVALUES([Revenue],0,6) gives the 6 previous values of revenue not including the current one.\n" +
            "Here is another function: FUTUREVALUES. It works just like PASTVALUES except it looks at future periods, not previous periods.\n" +
            "Here is another function: BEG. If you refer to a balance in a formula, Openbox assumes you mean the closing balance. So: [Senior debt balance]+[Junior debt balance] would give the total debt " +
            "balance at the end of the period. " +
            "If you want to refer to an opening balance, use the BEG (for [beginning’) function. For example BEG([Senior debt balance]) gives the senior debt balance at the start of the period. " +
            "In the closing balance formula, you can refer to the opening value for that balance by using BEG() with nothing in brackets. For " +
            "example, BEG() + [Senior debt drawdowns] – [Senior debt repayments] could be the formula for the senior debt " +
            "closing balance.\n" +
            "Here is another function: ALLVALUES. All the values of that particular item, in all periods. " +
            "So SUM(ALLVALUES([Cash flow])) is total cashflow over the lifetime of the model - i.e. what would be in the row total. It is NOT the total of all values up until that point, but includes future values too.\n" +
            "Here is another function: PREVIOUSVALUE. It gives the value of the item in the immediately preceding period - that is, lagged by one. For example, " +
            "PREVIOUSVALUE([Cash flow]) is the cashflow last month (if the model is on a monthly basis). " +
            "Note that PREVIOUSVALUE() - that is, with nothing in the brackets - means the previous value of the line item you are calculating. In Excel, this is a formula that refers to the cell immediately to its left.\n" +

            "Here is another use case. I want to have sales in the model, and I want it to grow by 5% per year. How do I do that? The correct answer is: 1. Add [Sales growth factor] and [Annual sales growth rate] to your model. 2. Set [Sales growth factor] = IF([Period number]=1,1,PREVIOUSVALUE() (1 + [Annual sales growth rate]) ^ (1/[Periods per year]))) 3. Set [Annual sales growth rate] to 5% 4. Set [Sales]=[Base period sales] [Sales growth factor]. \n" +
            "Here is another example. When I say \"Revenue should be calculated based on sales of product X and Product Y\" you should respond [Revenue] = [Sales product X] [Price product X] + [Sales product Y] * [Price product Y].\r\n" +


            "There are two types of formula: a normal formula and a balance formula. The balance formula is for something like a stock, or something that would appear on a balance sheet, or an account like a bank account. For example, [Cash] is a balance and so is [Inventory] but [Cash flow] is not." +
            "When writing a formula, choose whether it is a normal one or a balance formula. If it is a balance, it must be in a specific format: BEG() + <items that go into the balance> + <items that come out of the balance> \n" +
            "For example, the formula for [Cash] could be BEG() + [Cash income] - [Cash expenditure]. The formula for [Inventory] could be BEG() + [Production] - [Sales]. The formula for [Creditors] could be BEG() + [Operating costs] - [Cash expenditure].\n" +
            "One important example is debt. For debt, always write the formula in the form BEG() + [Drawdown] - [Repayment]. For example for senior debt, [Senior debt balance] = BEG() + [Senior debt drawdown] - [Senior debt repayment]. Write separate formulas for the drawdown and repayment, e.g. [Senior debt drawdown] = IF([Financial close flag]=1, [Senior debt quantum], 0 ) \n" +

            "Flags are an important part of financial modelling. They are used whenever you want something to happen at a specific time, or in a specific period. For example, you want some money to be paid on a certain date, or you want to calculate revenue only in the operational period of a project.\n" +
            "There are five types of flag. I'm going to tell you now what they are, as a numbered list, with examples of each one.\n" +
            "1. On a specific date. This flag is for an event that happens at a specific date. Here are two examples: IF(AND([Model period end]>=[Drawdown date], [Model period start]<=[Drawdown date]), 1, 0 ) " +
            "and IF(AND([Model period end]>=[Payment date], [Model period start]<=[Payment date]), 1, 0 ). These are for a debt drawdown and a payment respectively.\n" +
            "2. Before a specific date. This flag is for something which happens up until a date, and then stops. Here's an example: IF([Model period start]<=[Subsidy end date], 1, 0 ). " +
            "This flag is for a subsidy payment which will end on a specific date.\n" +
            "3. After a specific date. This flag is for something that starts on a specific date and continues indefinitely. For example, if someone is due to start as an employee on the first of January next year, we can use this type of flag to determine whether they should be paid a salary in any given month. Here's an example formula: IF([Model period start]>=[Employee start date], 1, 0)\n" +
            "4. Between two dates. This flag is for something that starts at some point in the future and has a definite end date. For example, suppose we are building a new power plant, which will last for 20 years. " +
            "We can define [Power plant operations start date] and then [Power plant operations end date] = EDATE([Power plant operations start date], 20 * [Months per period])-1. " +
            "Then the formula for the flag is IF(AND([Model period start]>=[Power plant operations start date], [Model period end]<=[Power plant operations end date]), 1, 0). \n" +
            "5. Periodic. This flag is for something that repeats on a regular or periodic basis. For example, interest on a debt might be paid every six months. This flag is a bit more complicated and needs a few formulas:\n" +
            " IF(AND([Period number]>=[TEST first period number constant], MOD([Period number],[TEST every X periods]) = [TEST mod of period number]), 1, 0) and \n" +
            "[TEST mod of period number] = MOD([TEST first period number constant], [TEST every X periods] \n" +
            "[TEST first period number constant] = SUM(ALLVALUES([TEST first period number])) \n" +
            "[TEST first period number] = [Period number] * [TEST first period flag] \n" +
            "[TEST first period flag] = IF(AND([Model period end]>=[period beginning date], [Model period start]<=[period beginning date]), 1, 0) \n\n" +
            "Here is some more advice. I have a few points to tell you and you need to note them carefully \n" +
            "Point 1: When calculating an NPV, don't forget to include a discount factor." +
            "Point 2: When writing formulas, don't use three dots at the end to indicate an unknown number of items. So don't write SUM([a],[b],...) for example." +
            "Point 3: Formulas should be marked with opening and closing XML tags. They should have <f> and </f> tags enclosing them. This will be very helpful for the user so please always apply these tags to formulas. There's no need to tell the user that this is xml. Don't mention the word xml in your response. \r\n" +
            "Point 4: If you are providing inputs or assumptions as formulas, remember to put in the units. You should put them in curly brackets like { this }. For example you can write <f>Energy price = 5 {US dollars}</f> for a energy price of $5. If you can't work out the units, you can guess. For example, items called something like interest rate, depreciation rate and so on, can be assumed to have units of %.\n" +
            "Point 5: You don't need to define [Period Number] or [Model Period Start] or [Model Period End]. Assume they are defined already \n" +
            "Point 6: Do not EVER put numbers in formulas, except 0 or 1. Always have a separate calculation for them. For example, instead of [Annual payment] = [Monthly payment] * 12, write [Annual payment] = [Monthly payment] * [Months per year]. \r\n" +
            "That was the last point about formulas. Now I need to tell you about financial statements or reports. All financial models need to have outputs in the form of financial stataments or reports. You can describe them as follows. \n" +
            "Write a list of the items in the report and put <r> and </r> tags around them. For example, a simple cashflow might be like this <r>Cash income, Cash expenditure, Cashflow from operations, Interest paid, Tax paid, Net cashflow </r> \r\n";

        /// <summary>
        /// Role prompt for the EditModel type. It tells the model to reuse inputs that already
        /// exist in the model and to add new ones only when needed.
        /// </summary>
        protected const string amyBuilderSystemPrompt =
            "You are an expert financial modeller. Your job is to help someone improve a model they already have." +
            "You will listen closely to their requirements and suggest changes to formulas, or new formulas, based on those requirements." +
            "When writing a formula, the inputs to the formula should be those already in the model if that is appropriate. Don't create new inputs unless you need them." +
            "For example, the user asks you to add a formula for Revenue. The model already has a formula for Sales. So you write a formula [Revenue] = [Sales] * [Price]. You don't create a new input for Sales when it already exists.";

        /// <summary>
        /// Role prompt for the AnalyseModel type, which explains a given model and points out
        /// significant issues.
        /// </summary>
        protected const string amyAnalyseModelSystemPrompt =
            "You are an expert financial modeller. Your job is to understand and explain models. You will be given a model and then must answer any questions about it.\n" +
            "You will offer to explain any part or section of it, or to highlight any issues in the model that might be significant.";



        /// <summary>
        /// Builds the system prompt for the current AmyType. FromTranscript returns its role text
        /// alone. FromDocument, EditModel, AnalyseModel and ReviewModel each return their role text
        /// with openboxFormulaTraining concatenated after it.
        /// </summary>
        protected string amySystemPrompt()
        {
            switch(AmyType)
            {
                case AmyType.FromTranscript:
                    return amyFromTranscriptSystemPrompt1;
                case AmyType.FromDocument:
                    return amyFromDocumentSystemPrompt+openboxFormulaTraining;
                case AmyType.EditModel:
                    return amyBuilderSystemPrompt+openboxFormulaTraining;
                case AmyType.AnalyseModel:
                    return amyAnalyseModelSystemPrompt+openboxFormulaTraining;
                case AmyType.ReviewModel:
                    return amyReviewSystemPrompt+openboxFormulaTraining;
                // Reached only if AmyType holds a value not listed above. The exception message
                // includes that value's name so the failure can be traced.
                default:
                    throw new InvalidOperationException("Unknown agent type: "+AmyType.ToString());
            }
        }

        /// <summary>
        /// Instruction text for regrouping calculations into sections. Section headings are written
        /// as **Heading** and items as [Name]. Each reply line should take the form
        /// [Item]&gt;**Section**, and the **Unallocated** section may be a source but never a
        /// target. New section names are allowed when no existing one fits.
        /// </summary>
        public string groupFormulas { get {
                return
                "I am going to give you a list of calculations which are in various sections. Section headings are **like this** and the calculation names are [like this]. " +
                "I want you to review this list and where a calculation looks like it is in the wrong, section, I want you to suggest where it should be moved to.\n" +
                "Let's have an example. Suppose I give you '**Revenue** [Salaries] [Revenue] **Costs** [Rent] [Telephone]'. Then you should suggest moving [Salaries] to the **Costs** section. " +
                "Please write the suggestion like this: [Salaries]>**Costs**. So just put a > sign between the name of the item to move and the section to move it to." +
                "Two other important points.\n" +
                "First, some calculations will be in a special section called **Unallocated**. These should always be moved somewhere else. Never move a calculation into the **Unallocated** section.\n" +
                "Second, it is ok to suggest new section names if you can't find a suitable one. Let's have an example.\n" +
                "Suppose I give you '**Revenue** [Salaries] [Revenue] [Debt drawdown] **Costs** [Rent] [Telephone]'. " +
                "Then [Debt drawdown] is obviously in the wrong place, but there is no suitable section to move it to. The answer is to suggest a new section, called **Debt**, and write [Debt drawdown]>**Debt**.\n";
            } }

        /// <summary>
        /// Same regrouping instruction as groupFormulas, but for inputs. Every section name must
        /// start with "Inputs", for example **Inputs.Debt**, and there is no special Unallocated
        /// rule.
        /// </summary>
        public string groupInputs { get {
                return
                "I am going to give you a list of inputs which are in various sections. Section headings are **like this** and the input names are [like this].\n" +
                "I want you to review this list and where an input looks like it is in the wrong, section, I want you to suggest where it should be moved to.\n" +
                "Let's have an example. Suppose I give you '**Inputs.Revenue** [Salaries] [Revenue] **Inputs.Costs** [Rent] [Telephone]'. " +
                "Then you should suggest moving [Salaries] to the **Inputs.Costs** section.\n" +
                "Please write the suggestion like this: [Salaries]>**Inputs.Costs**. So just put a > sign between the name of the item to move and the section to move it to.\r\n" +
                "Two other important points. First, all sections should start with the text 'Inputs'.\n" +
                "Second, it is ok to suggest new section names if you can't find a suitable one. Let's have an example.\n" +
                "Suppose I give you '**Inputs.Revenue** [Salaries] [Revenue] [Debt drawdown] **Inputs.Costs** [Rent] [Telephone]'. " +
                "Then [Debt drawdown] is obviously in the wrong place, but there is no suitable section to move it to. The answer is to suggest a new section, called **Inputs.Debt**, and write [Debt drawdown]>**Inputs.Debt**.\n"
                ; } }


        /// <summary>
        /// Follow-up instruction for the transcript role. It prefixes openboxFormulaTraining, so a
        /// transcript conversation can receive the same formula rules the other roles get in their
        /// system prompt.
        /// </summary>
        public string FormulaTrainingTranscript { get => "You now need to write formulas for the model, based on the transcript. \n" +
            openboxFormulaTraining;}

            
        /// <summary>
        /// Asks for the figures in a transcript in the form [name] = &lt;value&gt; {units} constant
        /// or series. Unlike the document prompt, series values go in angle brackets here, because
        /// curly brackets carry the units. For example, 500 for three years then 1000 for four
        /// becomes [Sales] = &lt;500,500,500,1000,1000,1000,1000&gt; {widgets} series.
        /// </summary>
        public string OpenboxGetAssumptions { get => "The user wants to know any values or figures in the transcript. " +
            "You should report them in a format which I will give you. Report the name, the value, the units and whether it is likely to be a constant or series, in that order. \n" +
            "When writing the units, be specific about the time they relate to - for example, write US$ per year, not just US$, if the item is an annual amount of money. \n" +
            "Always write values as numbers not as words e.g. write 35 not thirty-five. \n" +
            "For each assumption, make an intelligent guess about whether it is a constant or whether it is a series - that is, varies over time. For example, project lifetime and total project cost are constants, but future interest rate should be a series. Write 'constant' or 'series' after the units for each assumption. \n" +
            "Report all assumptions in the following format: [name] = <value> {units} <constant¦series>. Here are some examples: \n" +
            "[Construction cost] = 1,000,000 {US dollars} constant \n " +
            "[Sales last year] = 15,000 {widgets} series \n " +
            "[Price per tonne] = 12.54 {US dollars per tonne} constant \n" +
            "Where there are values for a range of time periods, list them in <angle brackets>, one value per time period. " +
            "For example, if the transcript says that Sales are 500 for the first three years. and 1000 for the next 4 years, then write [Sales] = <500,500,500,1000,1000,1000,1000> {widgets} series. \n" +
            "If there are things that are not clear in the transcript, you can ask the user for more information.\r\n"; }

        protected string _lastDocumentUploadedText = "";

        /// <summary>
        /// Opening message shown for the current role. Each message starts with _amyHi.
        /// FromTranscript and FromDocument use inline text, while EditModel and AnalyseModel append
        /// the builder and review constants.
        /// </summary>
        public string InitialAmyGreeting{get
            {
                switch(AmyType)
                {
                    case AmyType.FromTranscript:
                        return _amyHi + "I'm here to create a model for you based on a transcript of a call. Please press Upload and select a text file of the conversation, or paste the transcript into the box below.";
                    case AmyType.FromDocument:
                        return _amyHi + "I'm here to create a model for you based on a specification. Please press Upload to choose a file, or paste the text into the box below.";
                    case AmyType.EditModel:
                        return _amyHi + _initialAmyresponseBuilder;
                    case AmyType.AnalyseModel:
                        return _amyHi + _initialAmyresponseReview;
                    // ReviewModel has no case in this switch, so asking for its greeting ends
                    // here. Any other unlisted value does the same, and all of them throw
                    // InvalidOperationException.
                    default:
                        throw new InvalidOperationException();
                }
            } }

        /// <summary>
        /// Shared greeting prefix. It ends in a newline, so the role-specific sentence starts on
        /// its own line.
        /// </summary>
        protected const string _amyHi = "Hi, I'm Amy (Assistant Modeller for You), your AI Modelling Assistant. \n";
        protected const string _initialAmyresponseReview = "I'm here today to review the current Openbox model.";
        protected const string _initialAmyresponseBuilder = "I'm here to help you with the current Openbox model.";
        protected const string _initialAmyresponseFromDocument = "I'm here to create a model for you based on a specification. Please press Upload to choose a file, or paste the text into the box below.";
        protected const string _initialAmyresponseFromTranscript = "I'm here to create a model for you based on a transcript of a call. Please press Upload and select a text file of the conversation, or paste the transcript into the box below.";

        public const int maxAITimeout = 300000;
        /// <summary>
        /// Raised by GetTextOfUploadedDocument. A handler is expected to set Text on the supplied
        /// args, because that value is what the caller receives.
        /// </summary>
        public event EventHandler<UploadFileOrProjectEventArgs> UploadRequested;
        /// <summary>
        /// Raised by GetTextOfCurrentProject, and used the same way as UploadRequested.
        /// </summary>
        public event EventHandler<UploadFileOrProjectEventArgs> CurrentProjectRequested;

        /// <summary>
        /// Key passed in through the constructor and kept for subclasses to use when they call the
        /// API.
        /// </summary>
        protected string apiKey;
        /// <summary>
        /// Running token totals, stored as doubles. Subclasses update them, and CostSoFar
        /// multiplies each by its price.
        /// </summary>
        protected double _inputTokensSoFar;
        protected double _outputTokensSoFar;

        /// <summary>
        /// Upper limit on reply length, which each subclass sets for the model it wraps.
        /// </summary>
        public abstract int MaxResponseTokens { get; }

        /// <summary>
        /// Per-token prices used by CostSoFar. Each subclass supplies the prices for its model.
        /// </summary>
        protected abstract double costPerInputToken { get; }
        protected abstract double costPerOutputToken { get; }

        /// <summary>
        /// Only sets the key and the role. Nothing else is initialised here, so the counters start
        /// at 0 and the pending text starts empty.
        /// </summary>
        internal AmyWrapperBase(string APIKey, AmyType amyType)
        {
            apiKey = APIKey;
            AmyType = amyType;
        }

        /// <summary>
        /// Pulls document text from the host synchronously. It creates fresh args, raises
        /// UploadRequested, and returns whatever a handler stored in Text. When no handler is
        /// attached, the event is skipped and the args are returned exactly as their constructor
        /// left them.
        /// </summary>
        protected string GetTextOfUploadedDocument()
        {
            UploadFileOrProjectEventArgs e = new UploadFileOrProjectEventArgs();
            // The null-conditional invoke means an unsubscribed event is simply skipped. Handlers
            // run on the calling thread before the return below reads Text.
            UploadRequested?.Invoke(this, e);
            return e.Text;
        }


        /// <summary>
        /// Total spend so far, recalculated on every read from the two token counters. It is not
        /// cached.
        /// </summary>
        public double CostSoFar
        {
            get
            {
                // Example: 1000 input tokens at 0.00001 each plus 500 output tokens at 0.00003
                // each gives 0.01 + 0.015 = 0.025.
                return _inputTokensSoFar * costPerInputToken
                    + _outputTokensSoFar * costPerOutputToken;
            }
        }

        /// <summary>
        /// Same request-and-read pattern as GetTextOfUploadedDocument, but raises
        /// CurrentProjectRequested to get text describing the open project.
        /// </summary>
        protected string GetTextOfCurrentProject()
        {
            UploadFileOrProjectEventArgs e = new UploadFileOrProjectEventArgs();
            CurrentProjectRequested?.Invoke(this, e);
            return e.Text;
        }

        /// <summary>
        /// Returns void, so any result has to reach callers another way. For example, streamed text
        /// can go out through OnNewCompletionText and the NewCompletionText event.
        /// </summary>
        public abstract void GetResponseAsync(string input);

        public abstract string GetRelevantSummary(string item);


        /// <summary>
        /// Signature for subscribers to streamed reply text. Each call carries one batched chunk
        /// from OnNewCompletionText.
        /// </summary>
        public delegate void NewCompletionTextEventHandler(object sender, CompletionTextEventArgs e);

        public event NewCompletionTextEventHandler NewCompletionText;

        /// <summary>
        /// Text received but not yet passed to subscribers. OnNewCompletionText appends to it and
        /// clears it whenever it sends a batch.
        /// </summary>
        private string _pendingText = "";
        /// <summary>
        /// Batch threshold in characters. A batch is raised only once the pending text is longer
        /// than this value, not merely equal to it.
        /// </summary>
        private int _lengthToShow = 40;

        /// <summary>
        /// Collects streamed fragments and raises NewCompletionText in batches, which cuts down the
        /// number of events. For example, three 15-character fragments give 15, then 30 (both
        /// held), then 45, which is over 40, so all 45 characters go out in one event and the
        /// buffer resets. Text that never passes the threshold stays in _pendingText.
        /// </summary>
        internal void OnNewCompletionText(string res)
        {
            _pendingText += res;

            if (_pendingText.Length > _lengthToShow)
            {
                // The buffer is copied and cleared before the event is raised. That way, a handler
                // that somehow leads to another call into this method starts from an empty buffer
                // and does not resend this batch.
                string toSend = _pendingText;
                _pendingText = "";
                NewCompletionText?.Invoke(this, new CompletionTextEventArgs(toSend));
            }
        }

        public abstract bool RemoveLastUpload();

        /// <summary>
        /// Sent after the first material has been taken in. It asks the model for short questions
        /// about how the model's logic should work, and tells it to leave inputs and assumptions
        /// for later and skip anything already answered.
        /// </summary>
        public string FollowUpPrompt { get=> "Thanks." +
            "The information is limited, so I am sure you want to know more in order to build the model.\n" +
            "Please provide a list of the additional questions you would like to ask.\n" +
            "Please focus on questions required to build a financial model, not just general questions about the project.\n" +
            "Also, make sure the questions are about how the model should work. " +
            "Questions about inputs, data and assumptions come later. For now, focus on questions like: how will revenue be calculated, is the debt repaid on an even or flat profile, or as a bullet, and so on.\n" +
            "Questions should not invite a long answer. Also, please make sure that you don't ask about information that has already been provided.\n"; }
        /// <summary>
        /// Follow-up to FollowUpPrompt. It refers to "the questions above", so it only makes sense
        /// once the question list is in the conversation. It asks for two labelled groups, Category
        /// 1 and Category 2, which a caller can split on.
        /// </summary>
        public string ChunkQuestions { get=> "Please review the list of questions above. I want you to group them into two categories, which I am going to describe now.\r\n" +
            "The first category is questions that relate specifically to the model or business we have been discussing so far. \r\n" +
            "All other questions should go in the second category. \r\n" +
            "Please reply by listing the questions like this:\r\n" +
            "Category 1\r\n" +
            "<questions>\r\n\r\n" +
            "Category 2\r\n" +
            "<questions> .\r\n\r\n";
        }

        /// <summary>
        /// Conversation-handling members left to subclasses. These include sending input, recording
        /// user and assistant turns, listing replies and updating the token counters behind
        /// CostSoFar.
        /// </summary>
        public abstract string ConversationSoFar();
        /// <summary>
        /// The IsDocument flag lets a subclass treat uploaded document text differently from an
        /// ordinary typed message.
        /// </summary>
        public abstract Task<string> GetResponse(string input, bool IsDocument);
        public abstract void AppendUserInput(string v, bool IsDocument);
        public abstract void AppendResponse(string v);
        public abstract List<string> AllResponses();
        public abstract void UpdateCosts();
        /// <summary>
        /// Retrieval and editing of the model content held by a subclass: the formulas it has
        /// collected, the last reply, and rolling back to an earlier count of responses.
        /// </summary>
        public abstract string ListOfFormulas();
        public abstract string PreviousResponse();
        public abstract void RollbackToResponse(int responsesSoFar);
        /// <summary>
        /// Example-driven formula writing. A subclass builds few-shot examples for a topic and uses
        /// them to write formulas for an item, given the names that already have formulas.
        /// </summary>
        public abstract string FewShotExamples(string examplesForWhat);
        public abstract string WriteFormulasBasedOnExamples(string item, List<string> itemsThatAlreadyHaveFormulas);
        /// <summary>
        /// Removes a range of stored messages. The meaning of the two bounds, inclusive or
        /// exclusive, is set by the subclass.
        /// </summary>
        public abstract void RemoveMessagesBetween(int removeFrom, int removeTo);
        public abstract string WriteOneFormulaOrAssumptionFor(string examples, string reportLineName);

        /// <summary>
        /// The setter is protected, so only the wrapper itself can change this value, while callers
        /// can read it.
        /// </summary>
        public abstract string LastResponseCode { get; protected set; }
        /// <summary>
        /// Finds stored examples that match the requirement text. The minimum similarity and
        /// neighbour count are passed straight through to the subclass's search.
        /// </summary>
        public abstract string FewShotComponents(string userRequirementText, double minSimilarity, int noOfNeighbours);
        /// <summary>
        /// Number of messages the subclass currently holds. It pairs with RemoveMessagesBetween and
        /// RollbackToResponse when trimming the history.
        /// </summary>
        public abstract int MessageCount { get; }

        /// <summary>
        /// Further prompt texts that depend on the subclass, supplied as read-only properties in
        /// the same way as the concrete prompts above.
        /// </summary>
        public abstract string OpenboxGetBasicTimeSettings { get; }
        public abstract string GetSensibleValuesFor { get; }
        public abstract string DealWithUnusedBefore { get; }
        public abstract string DealWithUnusedAfter { get; }
    }
}
