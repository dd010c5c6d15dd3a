/*
 * Abstract base for directory searchers: a blocking Search returns a Directory, and SearchAsync
 * hands the criteria and result to a SearchCompleteDelegate. Each instance creates its Logger for
 * the SecurityAdmin area.
 */
using Seer.DirectoryServices.ActiveDirectory;
using Seer.BaseLibCS;

namespace UserModel
{
  public abstract class ActiveDirectorySearcherBase
  {
    protected Logger _logger;
    public abstract Directory Search(ActiveDirectorySearchCriteria criteria);
    public delegate void SearchCompleteDelegate(ActiveDirectorySearchCriteria criteria, Directory directory);
    public abstract void SearchAsync(ActiveDirectorySearchCriteria criteria, SearchCompleteDelegate callback);

    protected ActiveDirectorySearcherBase()
    {
      this._logger = new Logger(this, FunctionalArea.SecurityAdmin);
    }
  }
}
