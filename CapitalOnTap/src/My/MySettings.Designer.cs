using System.CodeDom.Compiler;
using System.ComponentModel;
using Microsoft.VisualBasic.CompilerServices;

namespace CapitalOnTap.My
{
	[GeneratedCode("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "17.14.0.0")]
	[EditorBrowsable(EditorBrowsableState.Advanced)]
	internal sealed class MySettings : global::System.Configuration.ApplicationSettingsBase
	{
		private static MySettings defaultInstance = ((MySettings)global::System.Configuration.ApplicationSettingsBase.Synchronized(new MySettings()));

		public static MySettings Default => defaultInstance;

		[global::System.Configuration.UserScopedSetting]
		[global::System.Diagnostics.DebuggerNonUserCode]
		[global::System.Configuration.DefaultSettingValue("")]
		public string dateFormat
		{
			get
			{
				return Conversions.ToString(this["dateFormat"]);
			}
			set
			{
				this["dateFormat"] = value;
			}
		}
	}
}
