/*
 * A collection of tracks built on the GaldaTix.Internal ObservableCollection; it can only be
 * created inside this assembly. AddRange passes each track to Add in enumeration order, and a null
 * sequence throws.
 */
using System.Collections.Generic;
using GaldaTix.Internal;

namespace GaldaTix.Controls.MapView
{
    public class MapViewTrackCollection :
        ObservableCollection<MapViewTrack>
    {
        #region Constructors (1)

        internal MapViewTrackCollection()
        {
        }

        #endregion Constructors

        #region Methods (1)

        // Public Methods (1) 

        public void AddRange(IEnumerable<MapViewTrack> tracks)
        {
            foreach (var track in tracks)
                Add(track);
        }

        #endregion Methods


    }
}
