/*
 * Event data that names a control point by its index. The constructor sets the index once and
 * ControlPointIndex reads it back. No range check is made here.
 */
using System;

namespace GaldaTix.Controls.MapView
{
    public class MapViewControlPointChangeEventArgs :
        EventArgs
    {
        #region Fields (1)

        private int _cpIndex;

        #endregion Fields

        #region Constructors (1)

        public MapViewControlPointChangeEventArgs(int controlPointIndex)
        {
            _cpIndex = controlPointIndex;
        }

        #endregion Constructors

        #region Properties (1)

        public int ControlPointIndex
        {
            get { return _cpIndex; }
        }

        #endregion Properties
    }
}
