/*
 * Contract for a statement importer: load a file and supply a toolbar button.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;

namespace PNCBankUS
{
	public interface IBasicInterface
	{
		Dictionary<string, Object> LoadFile(Dictionary<string, Object> args);
		ToolStripButton GetButton(Dictionary<string, Object> args);
	}
}
