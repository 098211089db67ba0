// Stands in for Telerik.Web.Mvc's grid ajax binding (not served by any package registry): GridModel
// and GridActionAttribute, which turns an action's GridModel into the grid's JSON
// {"data": [...], "total": n}, sorted and paged as the grid asks (orderBy, page, size).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Web.Mvc;

namespace Telerik.Web.Mvc
{
    public interface IGridModel
    {
        IEnumerable Data { get; }
        int Total { get; }
    }

    public class GridModel : IGridModel
    {
        public GridModel() : this(new object[0]) { }
        public GridModel(IEnumerable data) { Data = data; Total = -1; }

        public IEnumerable Data { get; set; }
        /// <summary>-1 until set: the number of rows in Data is used then.</summary>
        public int Total { get; set; }
    }

    public class GridModel<T> : IGridModel
    {
        public GridModel() : this(new T[0]) { }
        public GridModel(IEnumerable<T> data) { Data = data; Total = -1; }

        public IEnumerable<T> Data { get; set; }
        public int Total { get; set; }
        IEnumerable IGridModel.Data { get { return Data; } }
    }

    /// <summary>
    /// On an ajax request whose action returned a view of a grid model (or of a plain list),
    /// answers with the grid's JSON instead. The grid's request fields: orderBy
    /// ("Name-asc~Date-desc"), page (from 1) and size (rows per page; none or 0 for all).
    /// A GridModel with Total set is taken as already paged.
    /// </summary>
    [AttributeUsage(AttributeTargets.Method)]
    public class GridActionAttribute : ActionFilterAttribute
    {
        public override void OnActionExecuted(ActionExecutedContext filterContext)
        {
            var view = filterContext.Result as ViewResultBase;
            if (view == null || !filterContext.HttpContext.Request.IsAjaxRequest()) return;
            var model = view.ViewData.Model;
            var grid = model as IGridModel;
            var data = grid != null ? grid.Data : model as IEnumerable;
            if (data == null || model is string) return;

            var request = filterContext.HttpContext.Request;
            var rows = new List<object>();
            foreach (var row in data) rows.Add(row);
            int total = grid != null && grid.Total >= 0 ? grid.Total : rows.Count;
            if (grid == null || grid.Total < 0)
            {
                rows = Sort(rows, request["orderBy"]);
                int page, size;
                if (int.TryParse(request["size"], out size) && size > 0)
                {
                    if (!int.TryParse(request["page"], out page) || page < 1) page = 1;
                    rows = rows.Skip((page - 1) * size).Take(size).ToList();
                }
            }
            filterContext.Result = new JsonResult
            {
                Data = new Dictionary<string, object> { { "data", rows }, { "total", total } },
                JsonRequestBehavior = JsonRequestBehavior.AllowGet
            };
        }

        private static List<object> Sort(List<object> rows, string orderBy)
        {
            if (string.IsNullOrEmpty(orderBy) || rows.Count == 0) return rows;
            IOrderedEnumerable<object> sorted = null;
            foreach (var part in orderBy.Split('~'))
            {
                var dash = part.LastIndexOf('-');
                var member = dash < 0 ? part : part.Substring(0, dash);
                var descending = dash >= 0 && part.Substring(dash + 1).Equals("desc", StringComparison.OrdinalIgnoreCase);
                Func<object, object> key = row =>
                {
                    var property = row.GetType().GetProperty(member);
                    return property == null ? null : property.GetValue(row, null);
                };
                var comparer = Comparer<object>.Default;
                if (sorted == null)
                    sorted = descending ? rows.OrderByDescending(key, comparer) : rows.OrderBy(key, comparer);
                else
                    sorted = descending ? sorted.ThenByDescending(key, comparer) : sorted.ThenBy(key, comparer);
            }
            return sorted.ToList();
        }
    }
}
