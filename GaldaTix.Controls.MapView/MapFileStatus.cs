/*
 * Names two map file states: Ok, and a bad header.
 */
namespace GaldaTix.Controls.MapView
{
    public enum MapFileStatus
    {
        /// <summary>
        /// Ok is zero, so a default-initialised status reads Ok.
        /// </summary>
        Ok,
        BadHeader
    }
}
