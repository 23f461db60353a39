/*
 * Declares the two calls each statement loader exposes: loading a file into caller tables and
 * building its toolbar button.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace DBS_SG
{
    public interface IBasicInterface
    {
        Dictionary<string, Object> LoadFile(Dictionary<string, Object> args);
        ToolStripButton GetButton(Dictionary<string, Object> args);
    }
}
