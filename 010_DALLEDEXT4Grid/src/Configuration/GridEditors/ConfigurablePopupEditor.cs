/*
 * A popup grid editor that is also a configuration host. Its popup form shows the parameters a
 * ConfigBuilder derives from the editor's current value. Change notifications and PostConfig calls
 * go to an outer host when one was given to the constructor; otherwise RaiseConfigChanged fires
 * this editor's own ConfigurationChanged event. The three Popup properties are copied onto each
 * new popup form, and PostConfig re-sizes the top popup form when auto-sizing is on.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Forms;
using System.Drawing.Design;

using DALLEDEX.T4Grid.Util;
using DALLEDEX.T4Grid.UserEdit;
using DALLEDEX.T4Grid.UserEdit.Editors;
using DALLEDEX.T4Grid.Configuration.Attributes;


namespace DALLEDEX.T4Grid.Configuration.GridEditors
{
	/// <summary>
	/// Summary description for ConfigurablePopupEditor.
	/// </summary>
    [ConfigValueValidation(typeof(TipMethod), ValidationType.TypeConverter | ValidationType.ErrorMessage)]
    [ComplexConfigValue(typeof(TipMethod))]
	public class ConfigurablePopupEditor : PopupEditor, IGridEditor, IConfigHost
	{
        #region Fields
        /// <summary>
        /// Optional outer host that receives change notifications and PostConfig calls in place of
        /// this editor's own subscribers. It is null with the context-only constructor and after
        /// Dispose.
        /// </summary>
        IConfigHost mConfigHost;
   

        /// <summary>
        /// Constructors replace the default only with a non-null context, but the ConfigContext
        /// setter may store null, which is why its getter falls back to ConfigContext.Default.
        /// </summary>
        ConfigContext mContext = ConfigContext.Default;
        #endregion

		private ConfigurablePopupEditor()
		{
		}

        public ConfigurablePopupEditor(IConfigHost confighost, ConfigContext context)
        {
            mConfigHost = confighost;

            if (context != null)
            {
                mContext = context;
            }
        }

        /// <summary>
        /// Constructor
        /// </summary>
        public ConfigurablePopupEditor(ConfigContext context)
        {
            mConfigHost = null;

            if (context != null)
            {
                mContext = context;
            }
        }

       

        protected override void Dispose(bool disposing)
        {
            // Detaches the relay handler from the outer host and clears the reference, so later
            // notifications go to this editor's own event.
            if (disposing && mConfigHost != null)
            {
                mConfigHost.ConfigurationChanged -= new EventHandler<ConfigChangedEventArgs>(mConfigHost_ConfigurationChanged);
                mConfigHost = null;
            }

            base.Dispose(disposing);
        }

        void mConfigHost_ConfigurationChanged(object sender, EventArgs e)
        {
            this.RaiseConfigChanged();
        }

      
        public TipMethod PopupTipMethod { get; set; }

        public bool PopupShowGroups { get; set; }

        public bool PopupAutoSizeForm { get; set; }

        protected override Form OnCreatePopupForm()
        {
            // Empty strings are passed for category, component and filter, and this editor is the
            // form's only host. Object initializer assignments run after the form's constructor,
            // so the form's inner editor already exists when the settings are copied.
            return new ConfigurablePopupForm(this, "", "", "") 
            {
                PopupTipMethod = this.PopupTipMethod,
                PopupShowGroups = this.PopupShowGroups,
                PopupAutoSizeForm = this.PopupAutoSizeForm
            };
        }


        #region IConfigHost Members
        public event EventHandler<ConfigChangedEventArgs> ConfigurationChanged;

        public IEnumerable<ConfigParameter> GetConfigurationParameters()
        {
            // The builder itself is returned as the parameter sequence, with the current editor
            // value as its single component.
            ConfigBuilder builder = new ConfigBuilder(this, mContext);
            builder.AddComponent(this.GetEditorValue());

            return builder;
        }


        public ConfigContext ConfigContext
        {
            get { return mContext ?? ConfigContext.Default; }
            set { mContext = value; }
        }

        public void RaiseConfigChanged()
        {
            // With an outer host, only that host is notified; own subscribers fire only when there
            // is none.
            if (mConfigHost != null)
            {
                mConfigHost.RaiseConfigChanged();
            }
            else
            {
                // A subscriber's exception is traced and swallowed so it does not reach the
                // caller.
                try
                {
                    if (this.ConfigurationChanged != null)
                    {
                        this.ConfigurationChanged(this, ConfigChangedEventArgs.Empty);
                    }
                }
                catch (Exception e)
                {
                    Tracing.ErrorTrace("ConfigurablePopupEditor.mConfigHost_ConfigurationChanged(), Event handler raised an unhandled exception: {0}", e);
                }
            }
        }


        #endregion

        public void PostConfig(PostConfigArgs e)
        {
            if (mConfigHost != null)
            {
                mConfigHost.PostConfig(e);
            }

            if (this.PopupAutoSizeForm)
            {
                // Only the current top popup is resized, and only if it is a
                // ConfigurablePopupForm. The form also checks its own auto-size flag, which was
                // copied from this editor when the form was created.
                ConfigurablePopupForm form = PopupHelper.TopForm as ConfigurablePopupForm;

                if (form != null)
                {
                    form.AutoSizeForm();
                }
            }
        }

    }//eoc    


}
