/*
 * Contract for loading a statement file and supplying a toolbar button.
 */
using System.Collections.Generic;
using System.Windows.Forms;

namespace C6Bank
{
	public interface IBasicInterface
	{
		Dictionary<string, object> LoadFile(Dictionary<string, object> args);
		ToolStripButton GetButton(Dictionary<string, object> args);
	}
}
