/*
 * Represents one node of a report tree, holding a business rule, codes, a distribution directive
 * and a filter value, and gathers rules over its subtree either as one OR-joined string or as a
 * list of IMatchRule objects. A whole tree is stored as a flat run of per-node XML blocks, each
 * ending in "|", written in preorder so the root comes first. That text goes to a file, or into a
 * workbook custom XML part keyed by tree name. Loading splits the text on "|", deserializes each
 * block, links children to parents by ParentID, and copies the first node's values into this
 * instance.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Microsoft.VisualBasic;
using System.Xml.Serialization;
using System.IO;
using Evdavia.XLBI;
using Evdavia.NET.ReportingTrees;

namespace Evdavia.NET.ReportTreeInterfaces
{
    /// <summary>
    /// Report Tree Entity   
    /// </summary>
    [Serializable()]
    [XmlRoot("TreeEntity")]
    public class ReportTreeEntity : TreeEntity 
    {
        public ReportTreeEntity()
        {
        }

        public ReportTreeEntity(string ID, string Name)
            : base(ID, Name)
        {
        }

        /// <summary>
        /// The rule is kept only as a string; MatchRule parses it through MatchRuleFactory each
        /// time it is read.
        /// </summary>
        public ReportTreeEntity(string ID, string Name, string Rule)
            : base(ID, Name)
        {
            this.BusinessRule = Rule;
        }

        /// <summary>
        /// Constructor to load one tree
        /// </summary>
        /// <param name="FileName"></param>
        public ReportTreeEntity(string FileName)
        {
            // If the file does not exist nothing is read and the entity keeps its default, empty
            // values.
            this.Load(FileName);
        }
        /// <summary>
        /// Workbook specific loader
        /// </summary>
        /// <param name="workbook"></param>
        /// <param name="treeName"></param>
        public ReportTreeEntity(object workbook, string treeName)
        {
            // If the workbook has no part for treeName, the entity stays empty.
            this.LoadFromWorkbook(workbook, treeName);
        }

        public string SimpleFilterValue
        {
            get;set;
        }

        public string CompanyCode
        {
            get;
            set;
            
        }

        public string Code
        {
            get;
            set;
        }

        public string BusinessRule
        {
            get;
            set;
            
        }

        public string DistributionDirective
        {
            get;
            set;
        }

        /// <summary>
        /// A node with its own rule returns that rule and its descendants are not visited. A node
        /// without one returns the OR-join of its children's non-empty results. For example, a root
        /// with no rule and children "A" and "B" gives "A OR B", and a rule-less leaf with null
        /// Children gives "".
        /// </summary>
        private string getAllBusinessRules(ReportTreeEntity rte)
        {
            if (rte.BusinessRule == null)
            {
                if (rte.Children != null)
                {
                    string buildRuleString = "";
                    string childRuleString =  "";
                    foreach (ReportTreeEntity r in rte.Children)
                    {
                        childRuleString = getAllBusinessRules(r);
                        // Children that yield "" are skipped, so no leading, trailing or doubled "
                        // OR " appears.
                        if (childRuleString.Length > 0)
                        { 
                            if (buildRuleString.Length > 0)
                                buildRuleString = buildRuleString + " OR ";
                            
                            buildRuleString = buildRuleString + childRuleString;
                        }
                    }
                    return buildRuleString;
                } 
                else
                    return "";
            }
            else
                return rte.BusinessRule;
        }
        public string BusinessRules()
        {
            return getAllBusinessRules(this);
        }

        [XmlIgnore]
        public IMatchRule MatchRule
        {
            get
            {
                return MatchRuleFactory.GetMatchRule(this.BusinessRule);
            }
        }
        [XmlIgnore]
        public List<IMatchRule> AllMatchRules
        {
            get
            {
                return GetAllRules(this);
            }
        }

        /// <summary>
        /// Unlike getAllBusinessRules, this walks every node in preorder, so it also collects the
        /// rules of descendants under a node that has its own rule. Nodes whose MatchRule is null
        /// add nothing.
        /// </summary>
        private List<IMatchRule> GetAllRules(ReportTreeEntity startingFromEntity)
        {
            List<IMatchRule> rules = new List<IMatchRule>();
            if (startingFromEntity.MatchRule!= null)
            {
                rules.Add(startingFromEntity.MatchRule);
            }
            if (startingFromEntity.Children != null)
            {
                foreach (ReportTreeEntity child in startingFromEntity.Children)
                {
                    rules.AddRange(GetAllRules(child));
                }
            }
            return rules;
        }

        /// <summary>
        /// The node's own XML comes first, then two newlines and a "|" terminator, then each
        /// child's string in turn. A root R with leaves C1 and C2 gives "R\n\n|C1\n\n|C2\n\n|",
        /// which Deserialize splits back into three blocks plus a blank tail.
        /// </summary>
        public string SerializationString()
        {
            string val = "";

            // A "|" in a value is written as a character reference, so it cannot split a node.
            val = ObjectSerializer.Serialize(this, typeof(ReportTreeEntity)).Replace("|", "&#124;");
            val += Environment.NewLine;
            val += Environment.NewLine;
            val += "|";

            if (this.Children != null)
            {
                foreach (ReportTreeEntity rte in this.Children)
                {
                    val += rte.SerializationString();
                }
            }
            return val;
        }

        public void Save(string filename)
        {
            /*
             * Save changes in file system
             */
            if (SupportingFunctions.ContainsIllegalFileNameChars(filename))
            {
                // The message text is looked up as a resource, with the given English text as the
                // default.
                throw new Exception(string.Format(LangResource.GetResValue("REPTREEDLL_INVALIDFILENAME", "The filename {0} contains illegal characters"), filename));
            }

            // Any existing file with this name is overwritten.
            System.IO.File.WriteAllText(filename, this.SerializationString());
        }

        public void SaveToWorkbook(object workbook, string name)
        {
            dynamic unknown;
            // write to custom XML part in workbook
            // ---------------------------------
            unknown = modXLBI.GetCustomXMLPartForSerialisedXLBIObject((dynamic)workbook, ReportTreeCustomXMLPartContainer.BASE_ID + "|" + name);
            // An existing part stored under the same key is deleted before the new one is added,
            // so the workbook keeps one part per tree name. The key is BASE_ID + "|" + name.
            if ((unknown != null))
            {
                unknown.Delete();
            }
            string serStr;
            serStr = SerializationString();
            // The tree text is wrapped with its name in a container, and that container is
            // serialized again with XmlSerializer to form the part's XML.
            ReportTreeCustomXMLPartContainer xmlPart = new ReportTreeCustomXMLPartContainer();
            xmlPart.Name = name;
            xmlPart.TreeXML = serStr;
            XmlSerializer xs = new XmlSerializer(typeof(ReportTreeCustomXMLPartContainer));
            StringWriter sw = new StringWriter();
            xs.Serialize(sw, xmlPart);
            ((dynamic)workbook).CustomXMLParts.Add(sw.ToString());
            sw.Close();
        }

        private void Load(string filename)
        {
            if (System.IO.File.Exists(filename))
            {
                string XML;
                XML = System.IO.File.ReadAllText(filename);
                this.Deserialize(XML);
            }
        }
        /// <summary>
        /// Workbook specific loader
        /// </summary>
        /// <param name="workbook"></param>
        /// <param name="treeName"></param>
        private void LoadFromWorkbook(object workbook, string treeName)
        {
            // read from custom XML part in workbook
            // ---------------------------------
            dynamic unknown;
            unknown = modXLBI.GetCustomXMLPartForSerialisedXLBIObject((dynamic)workbook, ReportTreeCustomXMLPartContainer.BASE_ID + "|" + treeName);
            if (unknown != null)
            {
                ReportTreeCustomXMLPartContainer xmlPart;
                XmlSerializer xs = new XmlSerializer(typeof(ReportTreeCustomXMLPartContainer));
                StringReader sw = new StringReader(unknown.XML);
                xmlPart = (ReportTreeCustomXMLPartContainer)xs.Deserialize(sw);
                sw.Close();
                this.Deserialize(xmlPart.TreeXML);
            }
        }
        /// <summary>
        /// Performs a depth-first search from ObjEnt and returns the first node in preorder whose
        /// ID string equals uniqueID.ToString(), or null if there is none. The match only works if
        /// IDs are stored in the Guid's default hyphenated lowercase form.
        /// </summary>
        public ReportTreeEntity GetChildByID(ReportTreeEntity ObjEnt, Guid uniqueID)
        {
            if (ObjEnt.ID == uniqueID.ToString())
            {
                return ObjEnt;
            }
            else
            {
                if (ObjEnt.Children != null)
                {
                    foreach (ReportTreeEntity thisChildEnt in ObjEnt.Children)
                    {
                        // The search recurses through this instance, but the result depends only
                        // on ObjEnt and its subtree.
                        ReportTreeEntity foundChildEnt = this.GetChildByID(thisChildEnt, uniqueID);
                        if (foundChildEnt != null)
                        {
                            return foundChildEnt;
                        }
                    }
                }
            }
            return null;
        }

        private void Deserialize(string XML)
        {
            ReportTreeEntity entity = null;

            ArrayList OldTreeEntryCol = new ArrayList();
            foreach (string serializeStr in XML.Split('|'))
            {

                // Blank pieces are skipped, including the empty text after the final "|".
                if (serializeStr.Trim().Length > 0)
                {
                    entity = (ReportTreeEntity)ObjectSerializer.Deserialize(serializeStr, typeof(ReportTreeEntity));
                    OldTreeEntryCol.Add(entity);
                }
            }

            // Every pair of nodes is compared, so the work grows with the square of the node
            // count. Each node takes as children all nodes whose ParentID equals its ID.
            foreach (ReportTreeEntity rte in OldTreeEntryCol)
            {
                foreach (ReportTreeEntity rte_1 in OldTreeEntryCol)
                {
                    if (rte.ID == rte_1.ParentID)
                    {
                        rte.AddChild(rte_1);
                    }
                }
            }
            // Index 0 is the root because SerializationString writes a node before its children.
            // If the text held no non-blank block, this indexer throws
            // ArgumentOutOfRangeException.
            entity = (ReportTreeEntity)OldTreeEntryCol[0];
            // Setting the attributes for self
            this.Name = entity.Name;
            this.ID = entity.ID;
            this.Code = entity.Code;
            this.CompanyCode = entity.CompanyCode;
            this.Parent = entity.Parent;
            // This instance takes over the deserialized root's Children collection rather than
            // copying its items, which is how the relinked subtree ends up under this instance.
            this.Children = entity.Children;
            this.BusinessRule = entity.BusinessRule;
            this.DistributionDirective = entity.DistributionDirective;
            this.SimpleFilterValue = entity.SimpleFilterValue;
        }
    }
}
