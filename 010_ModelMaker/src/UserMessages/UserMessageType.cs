namespace ModelMaker
{
	/// <summary>
	/// The warnings and questions the program puts to the user. UserChoices holds the text and
	/// help page of each, and remembers (per user, or per project) whether to ask again; the
	/// choice is stored under the value's name, so names must not change.
	/// </summary>
	public enum UserMessageType
	{
		AddNewVariables,
		AddingBalancesAndNonBalances,
		ApparentCircularity,
		ArrayChanged,
		AutoCorrectBEG,
		BEGInNonBalance,
		BalanceHasMultipleFlags,
		CancelledAddingNames,
		CannotEditThatPartOfPreview,
		CantFindOBXValuesArgument,
		CloseExistingModelBeforePasteScope,
		ConstantsOnReport,
		CorkScrewDoesNotContainBEG,
		CouldNotAccessSheet,
		DeleteActuals,
		DeleteDuplicatePlaceholders,
		DeleteUnusedSheets,
		DuplicateLabelsBeforeIngesting,
		EmbeddedConstants,
		EmptySection,
		ErrorsBuildingModel,
		ExcelNotUsingSystemSeparators,
		FlowHasNoDimensions,
		FlowThatLooksLikeBalance,
		FunctionThatIsDifferentInExcel,
		ImportedComponentTimeline,
		InsufficientMemory,
		InvalidUnits,
		ItemsAlreadyExistWhenMerging,
		ItemsOnUnallocated,
		IterationNeededForPreview,
		MergeItemsWithPos,
		ModelDidNotConverge,
		ModelMoreGranularThanMonthly,
		ModificationsNotApplied,
		NamedRangeNotValid,
		NeedToRevalidateIfEnablingSecondaryAxis,
		NewItemConstant,
		PlaceholdersOnTimeSheet,
		PrimaryUsedInSecondary,
		ReplacingArray,
		RerunPreview,
		SetMissingUnits,
		SheetNameNotValid,
		ShowAllItems,
		SpecifiedVBAOrOptMacro,
		StandardTimeItemsMissing,
		SwitchingToBalanceButThereIsAFormula,
		TableInputsNotConstant,
		TransactionsTooLarge,
		TwoItemsSameExceptPunctuation,
		TwoItemsSameName,
		UnusedItems,
		UnusedPlaceholders,
		UseNonStandardBalance,
		ValidateAfterIngesting,
	}

	/// <summary>
	/// What the user chose for a message type. Ask is 0, the value a project returns when it
	/// holds no choice.
	/// </summary>
	public enum UserMessageChoice
	{
		Ask = 0,
		/// <summary>Do not show this message again.</summary>
		DontAsk = 1,
		/// <summary>Always answer yes without asking.</summary>
		Always = 2,
		/// <summary>Always answer no without asking.</summary>
		Never = 3
	}

	/// <summary>
	/// A choice kept in a project for one message type; read back as the UserMessageChoice of
	/// the same value (Ignore = DontAsk, Yes = Always, No = Never).
	/// </summary>
	public enum MessageChoice
	{
		Ask = UserMessageChoice.Ask,
		Ignore = UserMessageChoice.DontAsk,
		Yes = UserMessageChoice.Always,
		No = UserMessageChoice.Never
	}
}
