namespace UINext.Properties {
    // UINext's strings (the diagram's tool tips and messages), read from Resources.resx.
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal class Resources {
        
        private static global::System.Resources.ResourceManager resourceMan;
        
        private static global::System.Globalization.CultureInfo resourceCulture;
        
        internal Resources() {
        }
        
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("UINext.Properties.Resources", typeof(Resources).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }
        
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Globalization.CultureInfo Culture {
            get {
                return resourceCulture;
            }
            set {
                resourceCulture = value;
            }
        }
        
        internal static string DiagramFoldDependentsToggleButtonForReportLineItemToolTip {
            get {
                return ResourceManager.GetString("DiagramFoldDependentsToggleButtonForReportLineItemToolTip", resourceCulture);
            }
        }
        
        internal static string DiagramFoldDependentsToggleButtonNoDependentsToolTip {
            get {
                return ResourceManager.GetString("DiagramFoldDependentsToggleButtonNoDependentsToolTip", resourceCulture);
            }
        }
        
        internal static string DiagramFoldDependentsToggleButtonOnlyAntecedentToolTip {
            get {
                return ResourceManager.GetString("DiagramFoldDependentsToggleButtonOnlyAntecedentToolTip", resourceCulture);
            }
        }
        
        internal static string DiagramFoldDependentsToggleButtonToolTip {
            get {
                return ResourceManager.GetString("DiagramFoldDependentsToggleButtonToolTip", resourceCulture);
            }
        }
        
        internal static string DiagramFoldPrecedentsToggleButtonForInputToolTip {
            get {
                return ResourceManager.GetString("DiagramFoldPrecedentsToggleButtonForInputToolTip", resourceCulture);
            }
        }
        
        internal static string DiagramFoldPrecedentsToggleButtonForPlaceholderToolTip {
            get {
                return ResourceManager.GetString("DiagramFoldPrecedentsToggleButtonForPlaceholderToolTip", resourceCulture);
            }
        }
        
        internal static string DiagramFoldPrecedentsToggleButtonOnlyAntecedentToolTip {
            get {
                return ResourceManager.GetString("DiagramFoldPrecedentsToggleButtonOnlyAntecedentToolTip", resourceCulture);
            }
        }
        
        internal static string DiagramFoldPrecedentsToggleButtonToolTip {
            get {
                return ResourceManager.GetString("DiagramFoldPrecedentsToggleButtonToolTip", resourceCulture);
            }
        }
        
        internal static string GraphNodeTypeNotSupported {
            get {
                return ResourceManager.GetString("GraphNodeTypeNotSupported", resourceCulture);
            }
        }
    }
}
