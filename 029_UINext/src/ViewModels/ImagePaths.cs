/*
 * Holds WPF pack URIs for equation-node icons, all pointing into the component resources of one
 * referenced assembly. Since they are const strings, their values are compiled into every place
 * that uses them.
 */
namespace UINext.ViewModels
{
  internal class ImagePaths
  {
    internal const string HyperLinkIconPath = "pack://application:,,,/ModelMaker;component/assets/icons/equation-nodes/hyperlink.png";
    internal const string BalanceImagePath = "pack://application:,,,/ModelMaker;component/assets/icons/equation-nodes/eqnode-balance-light.png";
    internal const string ConstantImagePath = "pack://application:,,,/ModelMaker;component/assets/icons/equation-nodes/eqnode-constant-light.png";
    internal const string SeriesImagePath = "pack://application:,,,/ModelMaker;component/assets/icons/equation-nodes/eqnode-series-light.png";
    internal const string FlowImagePath = "pack://application:,,,/ModelMaker;component/assets/icons/equation-nodes/eqnode-flow-light.png";
    internal const string CommentImagePath = "pack://application:,,,/ModelMaker;component/assets/icons/equation-nodes/Speech Bubble_50px.png";
    internal const string FlagIconPath = "pack://application:,,,/ModelMaker;component/assets/icons/equation-nodes/eqnode-flag.png";
    internal const string DimensionsIconPath = "pack://application:,,,/ModelMaker;component/assets/icons/equation-nodes/eqnode-dimensions.png";
  }
}
