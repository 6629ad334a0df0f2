/*
 * Builds and fills an ASP.NET TreeView that browses the QA database by category. Init stores the
 * TreeView, and PopulateRoot and the string lookup both depend on it, so Init must be called
 * first. PopulateRoot then clears the tree and adds a "Database" root whose category children are
 * filled only when expanded. PopulateNode dispatches on a node's Value. A category value loads its
 * list from a newly created clsQADatabase, and a record value, a nine-character type tag followed
 * by the ID, lets part nodes load their characteristics in turn. Each loader clears the node's
 * children first, so loading again replaces the list instead of duplicating it.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;

using MIMENO;

namespace QAChartWeb
{
   /// <summary>
   /// Keeps no state but the TreeView; node kinds are told apart only by the strings in
   /// TreeNode.Value.
   /// </summary>
   public class clsTree
   {
      /// <summary>
      /// Values for the root and category nodes. All but TREEROOT begin with "TREEROOT_", so their
      /// first nine characters never match a TREE_ tag.
      /// </summary>
      private const string TREEROOT       = "TREEROOT"       ;
      private const string TREEROOT_USER  = "TREEROOT_USER"  ;
      private const string TREEROOT_PRIV  = "TREEROOT_PRIV"  ;
      private const string TREEROOT_PART  = "TREEROOT_PART"  ;
      private const string TREEROOT_WORK  = "TREEROOT_WORK"  ;
      private const string TREEROOT_ANYS  = "TREEROOT_ANYS"  ;
      private const string TREEROOT_TRAC  = "TREEROOT_TRAC"  ;
      private const string TREEROOT_GAGE  = "TREEROOT_GAGE"  ;
      private const string TREEROOT_DOCS  = "TREEROOT_DOCS"  ;

      /// <summary>
      /// Tags for record nodes. Each is exactly nine characters, the length PopulateNode cuts off
      /// and GetPartChars skips to reach the numeric ID.
      /// </summary>
      private const string TREE_USER      = "TREE_USER"      ;
      private const string TREE_PRIV      = "TREE_PRIV"      ;
      private const string TREE_PART      = "TREE_PART"      ;
      private const string TREE_WORK      = "TREE_WORK"      ;
      private const string TREE_ANYS      = "TREE_ANYS"      ;
      private const string TREE_TRAC      = "TREE_TRAC"      ;
      private const string TREE_GAGE      = "TREE_GAGE"      ;
      private const string TREE_DOCS      = "TREE_DOCS"      ;
      private const string TREE_CHAR      = "TREE_CHAR"      ;

      /// <summary>
      /// Set by Init. PopulateRoot and the string overload of PopulateNode dereference it, so
      /// calling them before Init throws NullReferenceException.
      /// </summary>
      private TreeView mTV;

      /// <summary>
      /// Only stores the reference and always returns true.
      /// </summary>
      public bool Init(TreeView tv)
      {
         mTV = tv;
         return true;
      }

      /// <summary>
      /// Clears every node, then rebuilds the fixed root with its eight categories; no records are
      /// loaded here.
      /// </summary>
      public bool PopulateRoot()
      {
         mTV.Nodes.Clear();
         TreeNode tnRoot;

         TreeNode tn;
         const string key = "Database";
         tnRoot = new TreeNode();
         tnRoot.Text         = key;
         tnRoot.Value        = TREEROOT;
         tnRoot.ImageUrl     = "/images/Database.png";
         mTV.Nodes.Add(tnRoot);

         tn = new TreeNode();
         tn.Text             = "User";
         tn.Value            = TREEROOT_USER;
         tn.ImageUrl         = "/images/User2.png";
         // PopulateOnDemand makes the TreeView ask for this node's children on first expansion,
         // which is when PopulateNode fills them.
         tn.PopulateOnDemand = true;
         tnRoot.ChildNodes.Add(tn);    // Add PopulateOnDemand

         tn = new TreeNode();
         tn.Text             = "Privilege";
         tn.Value            = TREEROOT_PRIV;
         tn.ImageUrl         = "/images/priv.png";
         tn.PopulateOnDemand = true;
         tnRoot.ChildNodes.Add(tn);    // Add PopulateOnDemand

         tn = new TreeNode();
         tn.Text             = "Part";
         tn.Value            = TREEROOT_PART;
         tn.ImageUrl         = "/images/part.png";
         tn.PopulateOnDemand = true;
         tnRoot.ChildNodes.Add(tn);    // Add Parts

         tn = new TreeNode();
         tn.Text             = "Workset";
         tn.Value            = TREEROOT_WORK;
         tn.ImageUrl         = "/images/Workset.png";
         tn.PopulateOnDemand = true;
         tnRoot.ChildNodes.Add(tn);    // Add PopulateOnDemand

         tn = new TreeNode();
         tn.Text             = "Analysis";
         tn.Value            = TREEROOT_ANYS;
         tn.ImageUrl         = "/images/analysis.png";
         tn.PopulateOnDemand = true;
         tnRoot.ChildNodes.Add(tn);    // Add PopulateOnDemand

         tn = new TreeNode();
         tn.Text             = "Traceability";
         tn.Value            = TREEROOT_TRAC;
         tn.ImageUrl         = "/images/Trace.png";
         tn.PopulateOnDemand = true;
         tnRoot.ChildNodes.Add(tn);    // Add PopulateOnDemand

         tn = new TreeNode();
         tn.Text             = "Gage";
         tn.Value            = TREEROOT_GAGE;
         tn.ImageUrl         = "/images/Gage.png";
         tn.PopulateOnDemand = true;
         tnRoot.ChildNodes.Add(tn);    // Add PopulateOnDemand

         tn = new TreeNode();
         tn.Text             = "Document";
         tn.Value            = TREEROOT_DOCS;
         tn.ImageUrl         = "/images/document.png";
         tn.PopulateOnDemand = true;
         tnRoot.ChildNodes.Add(tn);    // Add PopulateOnDemand

         return true;
      }

      /// <summary>
      /// Uses the node carried by the event arguments, such as those of a populate-on-demand
      /// request.
      /// </summary>
      public bool PopulateNode(TreeNodeEventArgs e)
      {
         return PopulateNode(e.Node);
      }

      public bool PopulateNode(string strNode)
      {
         TreeNode node = new TreeNode();
         // FindNode matches a value path, e.g. "TREEROOT/TREEROOT_PART" with the default "/"
         // separator, and yields null when nothing matches, which the private overload turns into
         // false.
         node = mTV.FindNode(strNode);
         return PopulateNode(node);
      }

      /// <summary>
      /// Returns false only for a null node; any other node returns true after the matching loader,
      /// if any, has run.
      /// </summary>
      private bool PopulateNode(TreeNode node)
      {
         if (node == null) 
         {
            return false;
         }

         // Category values are matched whole; a value with no case leaves the node unchanged.
         switch (node.Value) 
         {
            case TREEROOT_USER:
               GetUsers(node);
               break;

            case TREEROOT_PART:
               GetParts(node);
               break;

            case TREEROOT_PRIV:
               GetPrivs(node);
               break;

            case TREEROOT_ANYS:
               GetAnalysis(node);
               break;

            case TREEROOT_TRAC:
               GetTraces(node);
               break;

            case TREEROOT_WORK:
               GetWorksets(node);
               break;

            case TREEROOT_GAGE:
               GetGages(node);
               break;
         }

         // Guards the Substring below: "TREEROOT" has eight characters, so the root returns here
         // instead of throwing ArgumentOutOfRangeException.
         if (node.Value.Length < 9)
         {
            return true;
         }

         // A record value such as "TREE_PART42" gives "TREE_PART"; a category value gives
         // "TREEROOT_", which matches no case.
         switch (node.Value.Substring(0, 9))
         {
            case TREE_USER:
            case TREE_PRIV:
               break;

            // Part nodes are the only records with children of their own; the other tags are
            // leaves.
            case TREE_PART:
               GetPartChars(node);
               break;

            case TREE_WORK:
            case TREE_ANYS:
            case TREE_TRAC:
            case TREE_GAGE:
            case TREE_DOCS:
               break;
         }

         return true;
      }

      long GetUsers(TreeNode Node)
      {
         Node.ChildNodes.Clear();
         int nUserCount = 0;

         clsQADatabase QADB = new clsQADatabase(true);   
         QADB.Users.Populate(0);

         foreach (QAUser user in QADB.Users)
         {
            string strUser = user.UserName;
            TreeNode tn = new TreeNode(strUser);
            long lUser = user.UserID;
            // e.g. user ID 7 gives the value "TREE_USER7".
            tn.Value = TREE_USER + lUser.ToString();
            tn.ImageUrl = "/images/user.png";
            tn.PopulateOnDemand = false;
            Node.ChildNodes.Add(tn);
            nUserCount++;
         }

         return nUserCount;
      }

      long GetPrivs(TreeNode Node)
      {
         Node.ChildNodes.Clear();
         int nPrivCount = 0;

         clsQADatabase QADB = new clsQADatabase(true);   
         QADB.Privileges.Populate(0);

         foreach (QAPriv priv in QADB.Privileges)
         {
            string strPriv = priv.Name;
            long lPriv = priv.ID;
            TreeNode tn = new TreeNode(strPriv);
            tn.Value = TREE_PRIV + lPriv.ToString();
            tn.ImageUrl = "/images/priv.png";
            tn.PopulateOnDemand = false;
            // A click runs the page's JavaScript nodeClick with the privilege ID, e.g.
            // "javascript:nodeClick(3)", instead of posting back.
            tn.NavigateUrl = "javascript:nodeClick(" + lPriv.ToString() + ")";
            Node.ChildNodes.Add(tn);
            nPrivCount++;
         }

         return nPrivCount;
      }

      long GetWorksets(TreeNode Node)
      {
         Node.ChildNodes.Clear();
         int nWorksetCount = 0;

         clsQADatabase QADB = new clsQADatabase(true);    
         QADB.Worksets.Populate(0);

         foreach (QAWorkset ws in QADB.Worksets)
         {
            string strWorkset = ws.WorksetName;
            long lWorksetID = ws.WorksetID;
            TreeNode tn = new TreeNode(strWorkset);
            tn.Value = TREE_WORK + lWorksetID.ToString();
            tn.ImageUrl = "/images/workset.png";
            tn.PopulateOnDemand = false;
            Node.ChildNodes.Add(tn);
            nWorksetCount++;
         }

         return nWorksetCount;
      }

      long GetGages(TreeNode Node)
      {
         Node.ChildNodes.Clear();
         int nGageCount = 0;

         clsQADatabase QADB = new clsQADatabase(true);   
         QADB.Gages.Populate(0);

         foreach (QAGage gage in QADB.Gages)
         {
            string strGage = gage.Name;
            TreeNode tn = new TreeNode(strGage);
            long lGageID = gage.ID;
            tn.Value = TREE_GAGE + lGageID.ToString();
            tn.ImageUrl = "/images/gage.png";
            tn.PopulateOnDemand = false;
            Node.ChildNodes.Add(tn);
            nGageCount++;
         }

         return nGageCount;
      }

      /// <summary>
      /// Unlike the other loaders, each part node stays expandable, so its characteristics load
      /// later through GetPartChars.
      /// </summary>
      long GetParts(TreeNode Node)
      {
         Node.ChildNodes.Clear();
         int nPartCount = 0;

         clsQADatabase QADB = new clsQADatabase(true);    
         QADB.Parts.Populate();

         foreach (QAPart part in QADB.Parts)
         {
            TreeNode tn = new TreeNode(part.strPartName);
            long lPartID = part.lPartID;
            tn.Value = TREE_PART + lPartID.ToString();
            tn.ImageUrl = "/images/part.png";
            tn.PopulateOnDemand = true;
            Node.ChildNodes.Add(tn);
            nPartCount++;
         }

         return nPartCount;
      }

      long GetAnalysis(TreeNode Node)
      {
         Node.ChildNodes.Clear();
         int nAnalysisCount = 0;

         clsQADatabase QADB = new clsQADatabase(true);    
         QADB.Analysis.Populate();

         foreach (QAAnalysis ana in QADB.Analysis)
         {
            // The cast throws InvalidCastException if the field holds anything but a string, such
            // as DBNull.
            string strAnalysis = (string)ana["AnalysisName"];
            TreeNode tn = new TreeNode(strAnalysis);
            // The ID is parsed from its text form, so any numeric type works, but a non-numeric
            // value throws FormatException.
            long lAnalysisID = long.Parse(ana["AnalysisID"].ToString());
            tn.ImageUrl = "/images/analysis.png";
            tn.PopulateOnDemand = false;
            tn.Value = TREE_ANYS + lAnalysisID.ToString();
            Node.ChildNodes.Add(tn);
            nAnalysisCount++;
         }

         return nAnalysisCount;
      }

      long GetTraces(TreeNode Node)
      {
         Node.ChildNodes.Clear();
         int nTraceCount = 0;

         clsQADatabase QADB = new clsQADatabase(true);   
         QADB.Traces.Populate();

         foreach (QATrace trace in QADB.Traces)
         {
            string strTrace = trace.strTraceName;
            TreeNode tn = new TreeNode(strTrace);
            long lTraceID = trace.lTraceID;
            tn.Value = TREE_TRAC + lTraceID.ToString();
            tn.ImageUrl = "/images/trace.png";
            tn.PopulateOnDemand = false;
            Node.ChildNodes.Add(tn);
            nTraceCount++;
         }

         return nTraceCount;
      }


      /// <summary>
      /// Takes the part ID from the node's own value and lists that part's characteristics as
      /// leaves.
      /// </summary>
      long GetPartChars(TreeNode Node)
      {
         Node.ChildNodes.Clear();
         int nCharCount = 0;

         // Skips the nine-character tag: "TREE_PART42" yields "42".
         string strPartID = Node.Value.Substring(9);
         // int.Parse throws if the text is not an integer that fits an int.
         int lPartID = int.Parse(strPartID);

         clsQADatabase QADB = new clsQADatabase(true);    
         QADB.Parts.Populate(lPartID);
         // A part ID with no matching part produces no children and a count of 0.
         if (QADB.Parts.Count < 1) return 0;
         QAPart QAP = QADB.Parts[0];
         QAP.Characteristics.Populate(0);

         foreach (QACharacteristic QAC in QAP.Characteristics)
         {
            int lCharID = QAC.lCharID;
            string strChar = QAC.strCharName;
            TreeNode tn = new TreeNode(strChar);
            // TREE_CHAR matches no case in PopulateNode, so characteristic nodes never load
            // children.
            tn.Value = TREE_CHAR + lCharID.ToString();
            tn.ImageUrl = "/images/char.png";
            tn.PopulateOnDemand = false;
            Node.ChildNodes.Add(tn);
            nCharCount++;
         }

         return nCharCount;
      }
   }
}
