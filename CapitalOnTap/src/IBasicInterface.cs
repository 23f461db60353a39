/*
 * Plug-in contract: a toolbar button, and a file loader using keyed argument dictionaries.
 */
using System.Collections.Generic;
using System.Windows.Forms;

namespace CapitalOnTap
{
	public interface IBasicInterface
	{
		Dictionary<string, object> LoadFile(Dictionary<string, object> args);

		ToolStripButton GetButton(Dictionary<string, object> args);
	}
}
