/*
 * Defines a command that Do applies and Undo reverses.
 */
namespace dramevel.nw.nwbc.browser.util
{
    interface IUndoableCommand
    {
        void Do();
        void Undo();
    }
}
