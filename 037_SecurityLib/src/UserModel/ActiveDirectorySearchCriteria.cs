/*
 * Holds the parameters of one directory search: the text to look for, whether only exact matches
 * count, whether users and groups are included, and a cap on results. The one-argument constructor
 * keeps the defaults: both kinds included, approximate matching and a cap of -1, which ToString
 * reports as no limit.
 */
namespace UserModel
{
  public class ActiveDirectorySearchCriteria
  {
    private string _searchString;
    private bool _exactMatchOnly;
    private bool _includeUsers = true;
    private bool _includeGroups = true;
    /// <summary>
    /// -1 means the result size is not limited; ToString checks for exactly -1, so any other value,
    /// including 0, is shown as a limit.
    /// </summary>
    private int _maxResults = -1;

    public ActiveDirectorySearchCriteria(string searchString)
    {
      this._searchString = searchString;
    }

    public ActiveDirectorySearchCriteria(string searchString, bool exactMatchOnly, bool includeUsers, bool includeGroups, int maxResults)
    {
      this._searchString = searchString;
      this._exactMatchOnly = exactMatchOnly;
      this._includeUsers = includeUsers;
      this._includeGroups = includeGroups;
      this._maxResults = maxResults;
    }

    public string SearchString
    {
      get { return this._searchString; }
      set { this._searchString = value; }
    }

    public bool ExactMatchOnly
    {
      get { return this._exactMatchOnly; }
      set { this._exactMatchOnly = value; }
    }

    public bool IncludeUsers
    {
      get { return this._includeUsers; }
      set { this._includeUsers = value; }
    }

    public bool IncludeGroups
    {
      get { return this._includeGroups; }
      set { this._includeGroups = value; }
    }

    public int MaximumResultSize
    {
      get { return this._maxResults; }
      set { this._maxResults = value; }
    }

    public override string ToString()
    {
      // With "smith", both kinds included, exact match off and a cap of 10, this gives "Search
      // string='smith', (including users), (including groups), (approximate match) (limited to 10
      // results)".
      return string.Format("Search string='{0}', ({1} users), ({2} groups), ({3}) ({4})",
        new object[] { this.SearchString,
          this.IncludeUsers?"including":"excluding",
          this.IncludeGroups?"including":"excluding",
          this.ExactMatchOnly?"exact match only":"approximate match",
          this.MaximumResultSize == -1 ? "not limiting result size" : string.Format("limited to {0} results", this.MaximumResultSize)});
    }

  }
}
