// Stand-in for Telerik UI for WPF: QueryableCollectionView, a disposable collection view over any
// sequence (Aurora's PersonPage pages through the people grid with it), on WPF's ListCollectionView.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Data;

namespace Telerik.Windows.Data
{
    public class QueryableCollectionView : ListCollectionView, IDisposable
    {
        public QueryableCollectionView(IEnumerable source)
            : base(source as IList ?? source.Cast<object>().ToList())
        {
        }

        public void Dispose()
        {
            DetachFromSourceCollection();
        }
    }
}
