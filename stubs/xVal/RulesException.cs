// Stands in for xVal's xVal.ServerSide (not served by any package registry): RulesException, the
// rule violations a data layer throws, copied into an MVC ModelState by AddModelStateErrors.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web.Mvc;

namespace xVal.ServerSide
{
    public class ErrorInfo
    {
        public ErrorInfo(string propertyName, string errorMessage) : this(propertyName, errorMessage, null) { }
        public ErrorInfo(string propertyName, string errorMessage, object onObject)
        {
            PropertyName = propertyName; ErrorMessage = errorMessage; Object = onObject;
        }
        public string PropertyName { get; private set; }
        public string ErrorMessage { get; private set; }
        public object Object { get; private set; }
    }

    public class RulesException : Exception
    {
        public RulesException(IEnumerable<ErrorInfo> errors) { Errors = errors.ToList(); }
        public RulesException(string propertyName, string errorMessage) : this(propertyName, errorMessage, null) { }
        public RulesException(string propertyName, string errorMessage, object onObject)
            : this(new[] { new ErrorInfo(propertyName, errorMessage, onObject) }) { }

        public IEnumerable<ErrorInfo> Errors { get; private set; }

        public void AddModelStateErrors(ModelStateDictionary modelState) { AddModelStateErrors(modelState, null); }

        /// <summary>Adds each error under its property name, prefixed with "prefix." when a prefix is given.</summary>
        public void AddModelStateErrors(ModelStateDictionary modelState, string prefix)
        {
            foreach (var error in Errors)
            {
                var key = string.IsNullOrEmpty(prefix) ? error.PropertyName ?? "" : prefix + "." + error.PropertyName;
                modelState.AddModelError(key, error.ErrorMessage);
            }
        }
    }
}
