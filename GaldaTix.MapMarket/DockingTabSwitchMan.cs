/*
 * Coordinates page switching on a C1DockingTab by sending leave and enter callbacks to the
 * DockingTabPageInfo registered for each page. The constructor indexes the infos by page and hooks
 * SelectedIndexChanging. The handler asks the outgoing page's info to leave, cancels the switch
 * when DoLeave returns true, and otherwise runs DoEnter for the incoming page. Dispose unhooks the
 * handler and sets DockingTab to null, so the other members fail after it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using C1.Win.C1Command;
using C1.Win.C1FlexGrid;

namespace GaldaTix.MapMarket
{
    public sealed class DockingTabSwitchMan : IDisposable
    {
        #region Constructors

        public DockingTabSwitchMan(C1DockingTab tab, ICollection<DockingTabPageInfo> pages)
        {
            if (tab == null)
            {
                throw new ArgumentNullException("tab");
            }

            DockingTab = tab;
            DockingTab.SelectedIndexChanging += DockingTab_SelectedIndexChanging;

            // Each TabPage must be unique, because a repeated page makes Dictionary.Add throw
            // ArgumentException.
            pagesMap = new Dictionary<C1DockingTabPage, DockingTabPageInfo>(pages.Count);
            foreach (var pageInfo in pages)
            {
                pagesMap.Add(pageInfo.TabPage, pageInfo);
            }
        }
        #endregion Constructors

        #region Properties

        public C1DockingTab DockingTab { get; private set; }

        #endregion Properties


        #region Methods

        public void Dispose()
        {
            GC.SuppressFinalize(this);
            Dispose(true);
        }

        /// <summary>
        /// When page is already selected, its DoEnter runs directly here; a switch to another page
        /// reaches DoEnter through the SelectedIndexChanging handler instead.
        /// </summary>
        public void SetSelectedTabPage(C1DockingTabPage page)
        {
            if (DockingTab.SelectedTab == page)
            {
                DockingTabPageInfo pInfo;

                if (pagesMap.TryGetValue(page, out pInfo))
                {
                    pInfo.DoEnter(DockingTab);
                }
            }

            DockingTab.SelectedTab = page;
        }

        /// <summary>
        ///     Gets the docking tab page by the given name
        /// </summary>
        public C1DockingTabPage GetDockingTabPageByName(string name)
        {
            // Searches only registered pages and returns the first name match in dictionary order,
            // or null if none matches.
            foreach (var pair in pagesMap)
            {
                if (pair.Key.Name == name)
                {
                    return pair.Key;
                }
            }

            return null;
        }

        /// <summary>
        ///     call on "OK"-like command
        /// </summary>
        public bool DoLeaveOnCurrent()
        {
            var tp = DockingTab.SelectedTab;
            DockingTabPageInfo pageInfo;

            // Passes the current page as its own destination; true means its DoLeave refused,
            // while false also covers an unregistered page.
            return pagesMap.TryGetValue(tp, out pageInfo) && pageInfo.DoLeave(DockingTab, tp);
        }
        #endregion Methods


        #region Privates

        private readonly Dictionary<C1DockingTabPage, DockingTabPageInfo> pagesMap;

        private void DockingTab_SelectedIndexChanging(object sender, SelectedIndexChangingEventArgs e)
        {
            DockingTabPageInfo pageInfo;
            var prev = DockingTab.SelectedTab;
            var next = DockingTab.TabPages[e.NewIndex];

            if (prev != null
                && pagesMap.TryGetValue(prev, out pageInfo) && pageInfo.TabPage == prev)
            {
                // DoLeave's result is used directly as the cancel flag, so true keeps prev
                // selected and skips DoEnter for next.
                e.Cancel = pageInfo.DoLeave(DockingTab, next);
                if (e.Cancel)
                {
                    return;
                }
            }

            // Reached only when prev is unregistered or its leave check allowed the switch.
            if (next != null
                && pagesMap.TryGetValue(next, out pageInfo) && pageInfo.TabPage == next)
            {
                pageInfo.DoEnter(DockingTab);
            }
        }

        /// <summary>
        /// The finalizer passes false, so only an explicit Dispose unhooks the event.
        /// </summary>
        private void Dispose(bool disposing)
        {
            if (!disposing)
            {
                return;
            }

            if (DockingTab == null)
            {
                return;
            }

            DockingTab.SelectedIndexChanging -= DockingTab_SelectedIndexChanging;
            DockingTab = null;
        }

        ~DockingTabSwitchMan()
        {
            Dispose(false);
        }
        #endregion Privates
    }
}
