/*
 * Provides the shared base for the model maker's WPF commands: subclasses implement Execute and
 * may override CanExecute, Name and UserWarnings. Subclasses reach the singleton main screen, its
 * current project and its schematic report handler through properties that read those values again
 * on every access. HideBackstage closes the main ribbon's backstage through the bridge service.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Input;
using ModelMaker.Models;
using FenbeRo;
using UINext.Compatibility;

namespace ModelMaker.Commands;

/// <summary>
/// it is abstract because it doesn't implement execute. (good for interfaces but not for classes)
/// </summary>
public abstract class CommandWPF : ICommand
{
    List<string> _warnings = new();

    public MainScreen MainScreen => MainScreen.Instance;

    /// <summary>
    /// This is the "currently selected project" for this model maker. 
    /// </summary>
    protected Project Project => MainScreen.Instance.Project as Project;

    /// <summary>
    /// Returns null rather than throwing while no main screen instance exists.
    /// </summary>
    protected ISchematicReportHandler SchematicReportHandler
    {
        get
        {
            if(MainScreen != null)
                return MainScreen.SchematicReportHandler;
            return null;
        }
    }

    #region ICommand Members

    /// <summary>
    /// Forwarding to CommandManager.RequerySuggested lets WPF re-query CanExecute on its own
    /// triggers, so subclasses never raise this event themselves.
    /// </summary>
    public event EventHandler CanExecuteChanged
    {
        add{ System.Windows.Input.CommandManager.RequerySuggested += value; }
        remove{ System.Windows.Input.CommandManager.RequerySuggested -= value; }
    }

    public abstract void Execute(object parameter);

    public virtual bool CanExecute(object parameter)
    {
        return true;
    }

    #endregion

    public virtual List<string> UserWarnings => _warnings;
    public virtual string Name => GetType().Name;

    protected void HideBackstage()
    {
        var mainWindowSvc = ApplicationServiceProvider.Instance.GetService<IModelMakerBridgeService>().MainWindowServiceProvider;
        var mainRibbon = mainWindowSvc?.GetMainRibbon();
        mainRibbon?.HideBackStage();
    }
}
