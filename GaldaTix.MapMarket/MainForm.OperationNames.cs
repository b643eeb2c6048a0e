/*
 * Holds two fixed sets of operation names for the main form: five client operations and one
 * warehouse operation.
 */
using System.Windows.Forms;

using C1.Win.C1FlexGrid;
using C1.Win.C1Command.Docking;
using C1.Win.C1Command;
using C1.Win.C1SuperTooltip;

using GaldaTix.Controls.MapView;
using GaldaTix.Internal;
using GaldaTix.MapMarket.Market;

using PaintDotNet;
using GaldaTix.MapMarket.Track;

namespace GaldaTix.MapMarket
{
    /// <summary>
    /// Главный класс формы.
    /// </summary>
    public partial class MainForm : Form
    {
        #region Поля
        /// <summary>
        /// Static and readonly, so the set is built once and shared by every form instance; how
        /// names are compared depends on StringSet.
        /// </summary>
        private static readonly StringSet ValidClientOperations = new StringSet
                                                                  {
                                                                        "Приход",
                                                                        "Расход",
                                                                        "Возврат от клиента",
                                                                        "Возврат поставщику",
                                                                        "Сводная накладная по партнеру"
                                                                  };

        /// <summary>
        /// Built the same way as the client set, but with a single entry.
        /// </summary>
        private static readonly StringSet ValidWarehouseOperations = new StringSet
                                                                  {
                                                                      "Перемещение",
                                                                  };
        #endregion
    }
}
