/*
 * Contract for an importer: supply a toolbar button and load files from keyed arguments.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;

namespace direktde
{
    public interface IBasicInterface
    {
        Dictionary<string, Object> LoadFile(Dictionary<string, Object> args);

        ToolStripButton GetButton(Dictionary<string, Object> args);
    }
}
