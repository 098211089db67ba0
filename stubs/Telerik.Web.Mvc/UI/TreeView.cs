// Stands in for Telerik.Web.Mvc.UI's tree view items (not served by any package registry): the
// node a tree view posts when it loads children on demand, and the items an action answers with.
namespace Telerik.Web.Mvc.UI
{
    /// <summary>The node posted by the tree view (bound from its Text and Value fields).</summary>
    public class TreeViewItem
    {
        public string Text { get; set; }
        public string Value { get; set; }
    }

    /// <summary>One child node in an ajax answer; LoadOnDemand makes the tree ask for its children when expanded.</summary>
    public class TreeViewItemModel
    {
        public string Text { get; set; }
        public string Value { get; set; }
        public bool LoadOnDemand { get; set; }
    }
}
