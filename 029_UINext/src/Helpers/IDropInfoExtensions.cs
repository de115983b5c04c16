/*
 * Gives drop handlers a single list shape. Data that is already an IList<object> is returned as
 * is, and any other value, including null, is wrapped in a new one-item list.
 */
using GongSolutions.Wpf.DragDrop;
using System.Collections.Generic;

namespace UINext.Helpers
{
    public static class IDropInfoExtensions
    {
        public static IList<object> GetDataList(this IDropInfo dropInfo)
        {
            var dataList = dropInfo.Data as IList<object>;
            if (dataList == null)
            {
                dataList = new List<object>();
                dataList.Add(dropInfo.Data);
            }

            return dataList;
        }
    }
}
