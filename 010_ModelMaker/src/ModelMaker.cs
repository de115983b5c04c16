using System.Windows;
using System.Windows.Controls;
using ExternLinks;
using ModelMaker.ExternalLink_Subclassing;
using ModelMaker.Infix_communication;
using FenbeRo;
using NetOffice.ExcelApi;
using OfficeTools;

namespace ModelMaker
{
}
