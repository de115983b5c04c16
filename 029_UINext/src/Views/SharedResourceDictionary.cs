using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows;

namespace UINext.Views
{
        /// <summary>
        /// Helper class to share generic resources dictionary between assemblies.
        /// </summary>
        public class SharedResourceDictionary : ResourceDictionary
        {
            /// <summary>
            /// Internal cache of loaded dictionaries 
            /// </summary>
            static Dictionary<System.Uri, ResourceDictionary> sharedDictionaries;

            /// <summary>
            /// identify whether design mode is on or off
            /// </summary>
	#pragma warning disable CA1810 // Initialize reference type static fields inline
            static bool isInDesignerMode;
	#pragma warning restore CA1810 // Initialize reference type static fields inline

            /// <summary>
            /// Gets and sets source of shared dictionary 
            /// </summary>
            /// <value>
            /// The source URI.
            /// </value>
            WeakReference<System.Uri> sourceUri;
               /// <summary>
            /// Initializes the <see cref="SharedResourceDictionary"/> class. 
            /// </summary>
            static SharedResourceDictionary()
            {
                // Instantiate the dictionary
                sharedDictionaries = new Dictionary<System.Uri, ResourceDictionary>();

                // check whether designing is on or off
                isInDesignerMode = (bool)DesignerProperties.IsInDesignModeProperty
                                        .GetMetadata(typeof(DependencyObject)).DefaultValue;
            }

            /// <summary>
            /// Gets the shared dictionaries.
            /// </summary>
            /// <value>
            /// The shared dictionaries.
            /// </value>
            public static Dictionary<System.Uri, ResourceDictionary> SharedDictionaries
            {
                get
                {
                    return sharedDictionaries;
                }
            }

            /// <summary>
            /// Gets or sets the source of resource dictionary. 
            /// Source will be stored in a weak reference to prevent memory leaks. 
            /// The Garbage Collector can collect and reclaim the memory used by the object identified by a weak reference
            /// </summary>
            /// <value>
            /// The source URI.
            /// </value>
            public System.Uri Source
            {            
                get
                {
                    System.Uri uri;
                    if (this.sourceUri.TryGetTarget(out uri))
                        return uri;
                    return null;
                }
                set
	            {
                   this.sourceUri = new WeakReference<System.Uri>(value); 
                   if (!sharedDictionaries.ContainsKey(value) || isInDesignerMode) 
			       {
					   // this is used to visualise pages which contains dynamic resources
					   // eg: Styles from syncfusion assemblies
				       base.Source = value;

					   // the designer does not support the cache, so it is skipped in design mode
					   if (!isInDesignerMode)
							sharedDictionaries.Add(value, this);
			       }
			       else
			       {
				       this.MergedDictionaries.Add(sharedDictionaries[value]);
			       }
                }
            }
        }
}
