/*
 * Looks up users and groups in Active Directory that match a criteria object, either blocking the
 * caller or running on a thread-pool thread. Search and SearchAsync both end in the same private
 * PerformSearch. It opens a CActiveDirectory connection and fills one Directory from its root,
 * adding users first and then groups when the criteria ask for them. SearchAsync packs the
 * criteria and callback into a two-element array, and the thread-pool overload unpacks that array
 * by position.
 */
using System;
using Seer.BaseLibCS;
using Seer.BaseLibCS.Cryptography;
using Seer.BaseLibCS.Diagnostics;
using Seer.DirectoryServices.ActiveDirectory;
using Seer.DirectoryServices.ActiveDirectory.Converters;
using System.Diagnostics;
using Seer.Common;
using System.Threading;
using Directory = Seer.DirectoryServices.ActiveDirectory.Directory;

namespace UserModel.Server
{
  public class ActiveDirectorySearcher : ActiveDirectorySearcherBase
  {
    #region Public Functions

    public ActiveDirectorySearcher()
    {
    }

    public override Directory Search(ActiveDirectorySearchCriteria criteria)
    {
      _logger.Log(LogLevels.Debug, "Search", "Initiating Active Directory search with criteria: {0}", criteria);
      // No callback is passed, so the caller receives the result only through the return value.
      return PerformSearch(criteria, null);
    }

    public override void SearchAsync(ActiveDirectorySearchCriteria criteria, SearchCompleteDelegate callback)
    {
      _logger.Log(LogLevels.Debug, "SearchAsync", "Initiating Active Directory search with criteria: {0}", criteria);
      // Returns at once, and the callback then runs on a thread-pool thread, so a caller that
      // updates UI controls from it has to marshal back itself. The array order, criteria and then
      // callback, must match the indexes read in the single-argument PerformSearch.
      ThreadPool.QueueUserWorkItem(this.PerformSearch, new object[] { criteria, callback });
    }

    #endregion //Public Functions

    #region Private Functions

    /// <summary>
    /// This always returns a Directory and never throws; on failure the result may be empty or only
    /// partly filled. The callback is invoked with the results on success, or with null results on failure.
    /// </summary>
    private Directory PerformSearch(ActiveDirectorySearchCriteria criteria, SearchCompleteDelegate callback)
    {
      Directory searchResult = new Directory();
      // The cap is set before either Populate call runs, so both calls fill a Directory that
      // already has its limit.
      searchResult.MaxSize = criteria.MaximumResultSize;

      try
      {
        using (CActiveDirectory ad = new CActiveDirectory())
        {
          bool users = criteria.IncludeUsers;
          bool groups = criteria.IncludeGroups;

          if (users)
          {
            _logger.Log(LogLevels.DebugVerbose, "PerformSearch", "Adding users to search result");
            int userCount = searchResult.PopulateUsers(ad.Root, criteria.SearchString, criteria.ExactMatchOnly);
            _logger.Log(LogLevels.DebugVerbose, "PerformSearch", "Found {0} matching users", userCount);
          }

          if (groups)
          {
            _logger.Log(LogLevels.Debug, "PerformSearch", "Adding groups to search result");
            int groupCount = searchResult.PopulateGroups(ad.Root, criteria.SearchString, criteria.ExactMatchOnly);
            _logger.Log(LogLevels.DebugVerbose, "PerformSearch", "Found {0} matching groups", groupCount);
          }
        }
        callback?.Invoke(criteria, searchResult);
        return searchResult;
      }
      catch (Exception ex)
      {
        _logger.Log(LogLevels.Warning, "PerformSearch", "Failed to retrieve results: {0}", ex);
        callback?.Invoke(criteria, null);
      }
      return searchResult; // if we get here, we failed. Return blank results
    }

    private void PerformSearch(object state)
    {
      ActiveDirectorySearchCriteria criteria = ((object[])state)[0] as ActiveDirectorySearchCriteria;
      SearchCompleteDelegate callback = ((object[])state)[1] as SearchCompleteDelegate;

      PerformSearch(criteria, callback);
    }

    #endregion //Private Functions
  }
}
