/*
 * Holds the credential holders in an in-memory dictionary keyed by holder ID and answers the
 * platform's lookups from it by ID, by name search and by card number. AddCredentialCache fills
 * and updates the cache, firing a change notice only when an existing entry is replaced. A
 * ReaderWriterLockSlim lets lookups run side by side while writes are exclusive. The connection
 * manager calls Start on Connect and Stop on Disconnect, and Stop empties the cache.
 */
using SyteDex.Plugin;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Threading;
using VideoOS.Platform.AccessControl.Plugin;

namespace SyteDex.Managers
{
    public class SyteDexCredentialHolderManager : ACCredentialHolderManager
    {
        private ISystem _system;

        private AutoResetEvent _waitingForCredentialResponse;

        /// <summary>
        /// Guards _credentialCache: lookups take the read lock and AddCredentialCache takes the
        /// write lock.
        /// </summary>
        private readonly ReaderWriterLockSlim _credentialCacheLock = new ReaderWriterLockSlim();
        private readonly Dictionary<string, ACCredentialHolder> _credentialCache = new Dictionary<string, ACCredentialHolder>();

        /// <summary>
        /// Both properties report fixed support to the platform.
        /// </summary>
        public override bool CredentialHolderImageOverrideEnabled
        {
            get
            {
                return true;
            }
        }

        public override bool CredentialHolderSearchSupported
        {
            get
            {
                return true;
            }
        }

        internal SyteDexCredentialHolderManager(SyteDexSystem system)
        {
            _system = system;
            _waitingForCredentialResponse = new AutoResetEvent(false);
        }

        /// <summary>
        /// Returns null when the ID is not cached or the lookup throws.
        /// </summary>
        public override ACCredentialHolder GetCredentialHolder(string credentialHolderId)
        {
            Stopwatch stp = new Stopwatch();
            Logger.Instance.LoggerWriteLine(LoggingLevel.Debug, "GetCredentialHolder()");
            stp.Start();
            ACCredentialHolder credentialHolder = null;

            _credentialCacheLock.EnterReadLock();
            try
            {
                _credentialCache.TryGetValue(credentialHolderId, out credentialHolder);
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ex);
            }
            finally
            {
                _credentialCacheLock.ExitReadLock();
            }
            stp.Stop();
            Logger.Instance.LoggerWriteLine(LoggingLevel.Performance, "GetCredentialHolder() - Elapsed Time : " + stp.ElapsedMilliseconds.ToString());
            return credentialHolder;
        }

        /// <summary>
        /// Terms are split on commas and spaces and upper-cased, and a holder matches only if its
        /// upper-cased name contains every term, in any order. Example: "smi,ann" matches "Anna
        /// Smith". An empty search string gives no terms, so All is true and every holder matches
        /// up to the limit. If anything throws, null is returned.
        /// </summary>
        public override ACCredentialHolderSearchResults SearchCredentialHolders(string searchString, int searchLimit)
        {
            Stopwatch stp = new Stopwatch();
            Logger.Instance.LoggerWriteLine(LoggingLevel.Debug, "SearchCredentialHolders()");
            stp.Start();
            _credentialCacheLock.EnterReadLock();
            ACCredentialHolderSearchResults searchResults = null;

            try
            {

                var searchStrings = searchString.Split(new[] { ',', ' ' },
                                                StringSplitOptions.RemoveEmptyEntries)
                                                .Select(s => s.ToUpperInvariant()).ToArray();

                // Having a +1 on the Take logic will allow us to know if we have more results than the search result show limit passed in
                // if we do have more results that are not being shown then we can set SearchLimitExceeded to true so the client
                // application will show a message to the user indicating that the limit has been exceeded
                List<ACCredentialHolderSearchResult> credentialSearchResults = _credentialCache.Values
                    .Where(user => searchStrings.All(s => user.Name.ToUpperInvariant().Contains(s)))
                    .Take(searchLimit + 1)
                    .Select(ch => new ACCredentialHolderSearchResult(ch.Id, ch.Name, ch.CredentialHolderRoles)).ToList();

                var searchLimitExceeded = credentialSearchResults.Count == searchLimit + 1;
                if (searchLimitExceeded)
                {
                    // Remove the last element in the list so we only return the search limit in results
                    credentialSearchResults.RemoveAt(credentialSearchResults.Count - 1);
                }

                searchResults = new ACCredentialHolderSearchResults(credentialSearchResults.ToArray(), searchLimitExceeded);
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ex);
            }
            finally
            {
                _credentialCacheLock.ExitReadLock();
            }

            stp.Stop();
            Logger.Instance.LoggerWriteLine(LoggingLevel.Performance, "SearchCredentialHolders() - Elapsed Time : " + stp.ElapsedMilliseconds.ToString());
            return searchResults;
        }

        /// <summary>
        /// Scans every holder's properties for a key containing "Card" (case-sensitive) whose value
        /// equals cardNumber exactly. There is no early exit, so with several matches the last one
        /// enumerated wins; with none the result is String.Empty.
        /// </summary>
        internal string FindCredentialHolderID(string cardNumber)
        {
            Stopwatch stp = new Stopwatch();
            Logger.Instance.LoggerWriteLine(LoggingLevel.Debug, "FindCredentialHolderID()");
            stp.Start();
            _credentialCacheLock.EnterReadLock();
            string credentialHolderID = String.Empty;

            try
            {

                foreach (string ID in _credentialCache.Keys)
                {
                    foreach (ACProperty p in _credentialCache[ID].Properties)
                    {
                        if (p.Key.Contains("Card") && p.Value == cardNumber)
                        {
                            credentialHolderID = ID;
                        }
                    }
                }

            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ex);
            }
            finally
            {
                _credentialCacheLock.ExitReadLock();
            }

            stp.Stop();
            Logger.Instance.LoggerWriteLine(LoggingLevel.Performance, "FindCredentialHolderID() - Elapsed Time : " + stp.ElapsedMilliseconds.ToString());
            return credentialHolderID;
        }

        public void Start()
        {
            _credentialCacheLock.EnterWriteLock();
            try
            {
            }
            finally
            {
                _credentialCacheLock.ExitWriteLock();
            }
        }

        public void Stop()
        {
            _credentialCache.Clear();
        }

        /// <summary>
        /// A new ID is added without notice; replacing an existing ID fires
        /// FireCredentialHoldersChanged with the new holder while the write lock is still held.
        /// </summary>
        internal void AddCredentialCache(string s, ACCredentialHolder h)
        {
            _credentialCacheLock.EnterWriteLock();
            try
            {
                if (!_credentialCache.ContainsKey(s))
                {
                    _credentialCache.Add(s, h);
                }
                else
                {
                    _credentialCache[s] = h;
                    FireCredentialHoldersChanged(new[] { h });
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.LogException(ex);

            }
            finally
            {
                _credentialCacheLock.ExitWriteLock();
            }
        }

        internal void CredentialRetrieved()
        {
            _waitingForCredentialResponse.Reset();
        }

        #region IDisposable Support
        /// <summary>
        /// The lock is the only resource released, and only when disposing is true.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                _credentialCacheLock.Dispose();
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        #endregion
    }
}
