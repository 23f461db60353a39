/*
 * Importer contract: a file-loading call and a toolbar button, each taking named inputs in one
 * dictionary.
 */
namespace N26
{
    public interface IBasicInterface
    {
        System.Collections.Generic.Dictionary<string, object> LoadFile(System.Collections.Generic.Dictionary<string, object> args);
        System.Windows.Forms.ToolStripButton GetButton(System.Collections.Generic.Dictionary<string, object> args);
    }
}
