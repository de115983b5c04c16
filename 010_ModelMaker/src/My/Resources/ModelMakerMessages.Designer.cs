namespace ModelMaker.My.Resources {
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal class ModelMakerMessages {
        
        private static global::System.Resources.ResourceManager resourceMan;
        
        private static global::System.Globalization.CultureInfo resourceCulture;
        
        [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal ModelMakerMessages() {
        }
        
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("ModelMaker.ModelMakerMessages", typeof(ModelMakerMessages).Assembly);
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
        
        internal static System.Drawing.Bitmap eqnode_balance {
            get {
                object obj = ResourceManager.GetObject("eqnode_balance", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        internal static System.Drawing.Bitmap eqnode_balance_light {
            get {
                object obj = ResourceManager.GetObject("eqnode_balance_light", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        internal static System.Drawing.Bitmap eqnode_comment {
            get {
                object obj = ResourceManager.GetObject("eqnode_comment", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        internal static System.Drawing.Bitmap eqnode_constant {
            get {
                object obj = ResourceManager.GetObject("eqnode_constant", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        internal static System.Drawing.Bitmap eqnode_constant_light {
            get {
                object obj = ResourceManager.GetObject("eqnode_constant_light", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        internal static System.Drawing.Bitmap eqnode_externallink {
            get {
                object obj = ResourceManager.GetObject("eqnode_externallink", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        internal static System.Drawing.Bitmap eqnode_externallink_light {
            get {
                object obj = ResourceManager.GetObject("eqnode_externallink_light", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        internal static System.Drawing.Bitmap eqnode_flow {
            get {
                object obj = ResourceManager.GetObject("eqnode_flow", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        internal static System.Drawing.Bitmap eqnode_flow_light {
            get {
                object obj = ResourceManager.GetObject("eqnode_flow_light", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        internal static System.Drawing.Bitmap eqnode_series {
            get {
                object obj = ResourceManager.GetObject("eqnode_series", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        internal static System.Drawing.Bitmap eqnode_series_light {
            get {
                object obj = ResourceManager.GetObject("eqnode_series_light", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        internal static System.Drawing.Bitmap icon_add_input {
            get {
                object obj = ResourceManager.GetObject("icon_add_input", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        internal static System.Drawing.Bitmap icon_add_output_node {
            get {
                object obj = ResourceManager.GetObject("icon_add_output_node", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        internal static System.Drawing.Bitmap icon_change_time_base {
            get {
                object obj = ResourceManager.GetObject("icon_change_time_base", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        internal static System.Drawing.Bitmap icon_check_32x32 {
            get {
                object obj = ResourceManager.GetObject("icon_check_32x32", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        internal static System.Drawing.Bitmap icon_create_flow_in {
            get {
                object obj = ResourceManager.GetObject("icon_create_flow_in", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        internal static System.Drawing.Bitmap icon_create_flow_out {
            get {
                object obj = ResourceManager.GetObject("icon_create_flow_out", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        internal static System.Drawing.Bitmap icon_demote_line {
            get {
                object obj = ResourceManager.GetObject("icon_demote_line", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        internal static System.Drawing.Bitmap icon_focus_toggle {
            get {
                object obj = ResourceManager.GetObject("icon_focus_toggle", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        internal static System.Drawing.Bitmap icon_group_items {
            get {
                object obj = ResourceManager.GetObject("icon_group_items", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        internal static System.Drawing.Bitmap icon_new_balance {
            get {
                object obj = ResourceManager.GetObject("icon_new_balance", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        internal static System.Drawing.Bitmap icon_promote_line {
            get {
                object obj = ResourceManager.GetObject("icon_promote_line", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        internal static System.Drawing.Bitmap icon_red_x_32x32 {
            get {
                object obj = ResourceManager.GetObject("icon_red_x_32x32", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        internal static System.Drawing.Bitmap icon_subgroup_items {
            get {
                object obj = ResourceManager.GetObject("icon_subgroup_items", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        internal static System.Drawing.Bitmap icon_sum_of_above {
            get {
                object obj = ResourceManager.GetObject("icon_sum_of_above", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        internal static System.Drawing.Bitmap icon_sum_of_above_exc_sub {
            get {
                object obj = ResourceManager.GetObject("icon_sum_of_above_exc_sub", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        internal static string SubscriptSingleVariable {
            get {
                return ResourceManager.GetString("SubscriptSingleVariable", resourceCulture);
            }
        }
    }
}
