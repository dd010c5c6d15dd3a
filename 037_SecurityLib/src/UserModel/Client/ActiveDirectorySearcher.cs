/*
 * Searches Active Directory through the Signals web service, either blocking the caller or on a
 * MultiThreadPool thread. Both public paths end in the private PerformSearch. PerformSearch takes
 * a proxy from the injected signals provider, sets its timeout, calls SearchActiveDirectory with
 * the criteria fields and wraps the returned entries in a Directory. The result goes to the
 * optional callback and back to a blocking caller. Failures are logged and come back as null.
 */
using System;
using Seer.BaseLibCS.SeerWS;
using Seer.DirectoryServices.ActiveDirectory;
using Seer.Concurrency;
using Seer.BaseLibCS;

namespace UserModel.Client
{
    public class ActiveDirectorySearcher : ActiveDirectorySearcherBase
    {
        #region Private members
        /// <summary>
        /// Supplies the Signals web service proxy for each search; PerformSearch disposes the proxy
        /// it gets when that search ends.
        /// </summary>
        private SeerInterfaces.ISignalsProvider _signalsProvider;
        #endregion

        #region Constructor
        public ActiveDirectorySearcher(SeerInterfaces.ISignalsProvider signalsProvider)
        {
            _signalsProvider = signalsProvider;
        }
        #endregion

        #region Public methods
        /// <summary>
        /// Search Active Directory
        /// </summary>
        public Seer.DirectoryServices.ActiveDirectory.Directory Search(ActiveDirectorySearchCriteria criteria, TimeSpan timeout)
        {
            _logger.Log(LogLevels.logINFORMATION, "Search", "Initiating Active Directory search with criteria: {0}", criteria);
            // No callback is passed, so the result reaches the caller only through the return
            // value, which is null if the search failed.
            return PerformSearch(criteria, timeout, null);
        }

        /// <summary>
        /// Asynchronously search Active Directory
        /// </summary>
        public void SearchAsync(ActiveDirectorySearchCriteria criteria, TimeSpan timeout, SearchCompleteDelegate callback)
        {
            _logger.Log(LogLevels.logINFORMATION, "SearchAsync", "Initiating Active Directory search with criteria: ", criteria);
            // The return value of PerformSearch is discarded on the pool thread, so the callback
            // is the only way the Directory, or null on failure, gets back.
            MultiThreadPool.Execute(()=> PerformSearch(criteria,timeout,callback));
        }

        #endregion

        #region Overrides

        public override Seer.DirectoryServices.ActiveDirectory.Directory Search(ActiveDirectorySearchCriteria criteria)
        {
            // 30000 seconds becomes 30,000,000 milliseconds in PerformSearch, which still fits in
            // an int.
            return Search(criteria, TimeSpan.FromSeconds(30000));
        }

        public override void SearchAsync(ActiveDirectorySearchCriteria criteria, SearchCompleteDelegate callback)
        {
            SearchAsync(criteria, TimeSpan.FromSeconds(30000), callback);
        }

        #endregion

        #region Private Methods

        /// <summary>
        /// results stays null unless the web service call and the Directory construction both
        /// succeed, so callers and callbacks see null on any failure.
        /// </summary>
        private Seer.DirectoryServices.ActiveDirectory.Directory PerformSearch(ActiveDirectorySearchCriteria criteria, TimeSpan timeout, SearchCompleteDelegate callback)
        {
            Seer.DirectoryServices.ActiveDirectory.Directory results = null;
            try
            {
                using (Signals signalsWebService = _signalsProvider.Signals)
                {
                    _logger.Log(LogLevels.logVERBOSE, "PerformSearch", "Setting timeout to {0}", timeout);
                    // The timeout is set in milliseconds, so 30 seconds gives 30000. A TimeSpan
                    // beyond int.MaxValue milliseconds (about 24.8 days) makes Convert.ToInt32
                    // throw, and the catch turns that into a null result.
                    signalsWebService.Timeout = Convert.ToInt32(timeout.TotalMilliseconds);

                    _logger.Log(LogLevels.logINFORMATION, "PerformSearch", "Invoking {0} on web service at {1}", "SearchActiveDirectory", signalsWebService.CurrentEndPoint);
                    // Perform the web service call - this thread should block if there's a hang
                    DirectoryEntryInfo[] entries = signalsWebService.SearchActiveDirectory(criteria.SearchString, criteria.ExactMatchOnly, criteria.IncludeUsers, criteria.IncludeGroups, criteria.MaximumResultSize);
                    _logger.Log(LogLevels.logINFORMATION, "PerformSearch", "Retrieved {0} results", entries.Length);
                    results = new Seer.DirectoryServices.ActiveDirectory.Directory(entries);
                    if (callback != null)
                    {
                        callback(criteria, results);
                    }
                }
            }
            catch (Exception e)
            {
                _logger.Log(LogLevels.logERROR, "PerformSearch", "Failed to retrieve results: {0}", e);
                if (callback != null)
                {
                    callback(criteria, null);
                }
            }
            return results;
        }


        /// <summary>
        /// Unpacks an object[] state holding the criteria, timeout and callback at indexes 0, 1 and
        /// 2; index 1 must hold a boxed TimeSpan or the cast throws.
        /// </summary>
        private void PerformSearch(object state)
        {
            ActiveDirectorySearchCriteria criteria = ((object[])state)[0] as ActiveDirectorySearchCriteria;
            TimeSpan timeout = (TimeSpan)((object[])state)[1];
            SearchCompleteDelegate callback = ((object[])state)[2] as SearchCompleteDelegate;
            PerformSearch(criteria, timeout, callback);
        }

        #endregion

    }
}
