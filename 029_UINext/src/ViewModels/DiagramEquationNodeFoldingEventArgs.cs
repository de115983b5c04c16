/*
 * Event data for a folding event on a diagram equation node, carrying that node and its affiliated
 * nodes. The constructor passes both arguments through Validator.Validate before storing them, and
 * keeps the list reference it receives.
 */
using System ;
using System.Collections ;
using System.Collections.Generic ;

using UINext.Helpers ;

namespace UINext.ViewModels ;

public sealed class DiagramEquationNodeFoldingEventArgs : EventArgs
{
	#region Properties
	public IList<DiagramEquationNodeViewModel> AffiliatedNodes { get ; }
	public DiagramEquationNodeViewModel        Node            { get ; }
	#endregion

	#region Constructors
	public DiagramEquationNodeFoldingEventArgs( DiagramEquationNodeViewModel      node ,
	                                            IList<DiagramEquationNodeViewModel> affiliatedNodes )
	{
		Validator.Validate( node , nameof( node ) ) ;
		Validator.Validate<DiagramEquationNodeViewModel>( affiliatedNodes , nameof( affiliatedNodes ) ) ;

		Node            = node ;
		AffiliatedNodes = affiliatedNodes ;
	}
	#endregion
}
