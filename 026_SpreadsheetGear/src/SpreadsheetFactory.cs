/// <summary>
/// Supplies a SheetChart and a SearchFactory, each given this factory. For the 걺.訧 kind it returns
/// a 㚝 instance, and null for any other kind.
/// </summary>
internal class SpreadsheetFactory : 躯 {
	internal SpreadsheetFactory(瘫 context, FactoryOptions options) : base(context, options) {
	}
	internal override 䟰 阄() {
		return new SheetChart(this.遑(), this);
	}
	internal override 猖 頒() {
		return new SearchFactory(this.贼(), this);
	}
	internal override 坙 霋(걺 kind) {
		if (kind == 걺.訧) {
			return new 㚝(this.轊(), this);
		}
		return null;
	}
}
