/*
 * Excludes an existing PST file from the Windows Search system index by adding an exclusion rule
 * to the index's crawl scope.
 */
using Microsoft.Search.Interop;
using System;

namespace JaldaRel.Helpers
{
    public class PstIndexingDisabler
    {
        const uint FF_INDEXCOMPLEXURLS = 1;
        const uint FF_SUPPRESSINDEXING = 2;

        public static void RemoveIndexing(string pstPath)
        {
            try
            {
                // A missing file returns without touching the index.
                if (System.IO.File.Exists(pstPath) == false) return;

                CSearchManagerClass l_searchManager = new CSearchManagerClass();
                ISearchCatalogManager searchCatalogManager = (ISearchCatalogManager)(l_searchManager.GetCatalog("SystemIndex"));
                ISearchCrawlScopeManager l_ISearchCrawlScopeManager = searchCatalogManager.GetCrawlScopeManager();

                // A rule is added only when the path is currently in scope, which shows as a
                // result of 1.
                if (l_ISearchCrawlScopeManager.IncludedInCrawlScope(pstPath) == 1)
                {
                    // The zero argument makes this an exclusion rule, and SaveAll must follow to
                    // commit it.
                    l_ISearchCrawlScopeManager.AddDefaultScopeRule(pstPath, 0, FF_SUPPRESSINDEXING);
                    l_ISearchCrawlScopeManager.SaveAll();
                }
            }
            catch(Exception)
            { }
        }
    }
}
