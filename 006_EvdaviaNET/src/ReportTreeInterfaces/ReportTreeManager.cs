using System;
using System.Collections.Generic;
using Evdavia.NET.ReportingTrees;
using System.IO;
using Evdavia.XLBI;

namespace Evdavia.NET.ReportTreeInterfaces
{
    public class ReportTreeManager
    {
        private object _wb;
        private bool _useworkbookstorage = false;
        private string _treeFilesPath = "";

        /// <summary>
        /// Creates a new ReportTreeManager instance. A file path to use as a storage location for the reporting trees
        /// must be provided.
        /// </summary>
        /// <param name="treeFilesPath">Path to use as storage location e.g. "c:\trees"</param>
        public ReportTreeManager(string treeFilesPath)
        {
            _treeFilesPath = treeFilesPath;
            PrepareAndAssertForFileStorage();
        }

        /// <summary>
        /// Creates a new ReportTreeManager instance. A workbook must be provided as a storage location
        /// for Report Tree objects.
        /// </summary>
        /// <param name="workbook">Excel 2007+ workbook to store reporting trees in</param>
        public ReportTreeManager(object workbook)
        {
            _wb = workbook;
            _useworkbookstorage = true;

        }

        private void PrepareAndAssertForFileStorage()
        {
            bool foldernameExists = false;
            try
            {
                // Directory.Exists returns false rather than throwing for most bad paths, so
                // errors mostly surface at creation below.
                foldernameExists = Directory.Exists(_treeFilesPath);
            }
            catch (Exception ex)
            {
                throw new Exception(string.Format(LangResource.GetResValue("REPTREEDLL__ERRMSG_TREEFOLDER_ERRORLOCATING", "An error occurred trying to locate the Reporting Trees folder [{0}]. The error was: {1}"), _treeFilesPath, ex.Message));
            }
            try
            {
                // Both failures are rethrown as a plain Exception carrying the folder path and the
                // inner message only.
                if (foldernameExists == false)
                {
                    // CreateDirectory also creates any missing parent folders.
                    Directory.CreateDirectory(_treeFilesPath);
                }
            }
            catch (Exception ex)
            {
                throw new Exception(string.Format(LangResource.GetResValue("REPTREEDLL_ERRMSG_TREEFOLDER_ERRORCREATING", "An error occurred trying to create the Reporting Trees folder [{0}]. The error was: {1}"), _treeFilesPath, ex.Message));
            }
        }

        /// <summary>
        /// Gets an existing Reporting Tree by treeName (string), or null.
        /// </summary>
        /// <param name="treeName">Name of the tree</param>
        /// <returns>The reporting tree object, or null</returns>
        public ReportTreeEntity GetExistingReportingTree(string treeName)
        {
            ReportTreeEntity tree = null;
            if (DoesTreeExist(treeName))
            {
                if (_useworkbookstorage)
                {
                    tree = new ReportTreeEntity(_wb, treeName);
                }
                else
                {
                    string tempFilePath = GetTreeFilePathForTreeName(treeName);
                    tree = new ReportTreeEntity(tempFilePath);
                }
            }

            return tree;
        }

        /// <summary>
        /// Gets the list of stored trees without loading any tree objects.
        /// For workbook storage the tree names are returned, for file storage the full tree file paths.
        /// </summary>
        /// <returns>The stored tree names or tree file paths</returns>
        public string[] TreeList()
        {
            if (_useworkbookstorage)
            {
                return GetTreeNameListFromWorkbook(_wb).ToArray();
            }
            else
            {
                // Full paths are returned here; GetTreeList strips folder and extension for
                // display names.
                string[] filelist = Directory.GetFiles(_treeFilesPath, "*.tre");
                return filelist;
            }
        }


        /// <summary>
        /// Gets the names of the stored trees without loading any tree objects.
        /// </summary>
        /// <returns>The stored tree names</returns>
        public string[] GetTreeList()
        {
            if (_useworkbookstorage)
            {
                return GetTreeNameListFromWorkbook(_wb).ToArray();
            }
            else
            {
                string[] filelist = Directory.GetFiles(_treeFilesPath, "*.tre");
                for(int i = 0; i < filelist.Length; i++)
                {
                    //Remove path and extension from name
                    FileInfo f = new FileInfo(filelist[i]);
                    string fn = f.Name;
                    // Directory.GetFiles with "*.tre" can also match longer extensions, so only an
                    // exact ".tre" ending is cut off.
                    if(fn.EndsWith(".tre", StringComparison.OrdinalIgnoreCase))
                    {
                        // Four characters is the length of ".tre", e.g. "Budget.tre" becomes
                        // "Budget".
                        fn = fn.Substring(0, fn.Length - 4);
                    }
                    filelist[i] = fn;
                }
                return filelist;
            }

        }

        /// <summary>
        /// Renames a reporting tree, deleting the previous version.
        /// </summary>
        /// <param name="treeName">Name of the tree</param>
        public void RenameTree(string treeName, string newTreeName)
        {
            //Copy the tree with new name
            CopyReportTree(treeName, newTreeName);
            
            //Delete the tree with old name
            DeleteTree(treeName);
        }
        /// <summary>
        /// Deletes a reporting tree from the manager
        /// </summary>
        /// <param name="Name">Name of the tree</param>
        public void DeleteTree(string Name)
        {
            if (_useworkbookstorage)
            {
                DeleteTreeFromWorkbook(_wb, Name);
            }
            else
            {
                DeleteTreeFromFileStorage(Name);
            }

        }

        private void DeleteTreeFromWorkbook(object workbook, string Name)
        {
            // The existence check goes through TreeList, so it ignores case, while the lookup
            // below uses the name as given.
            if (!DoesTreeExist(Name))
            {
                throw new Exception(string.Format(LangResource.GetResValue("REPTREEDLL_ERRMSG_TREEFILE_NOTEXIST", "The tree {0} does not exist"),Name));
            }

            // The part is looked up by the same "BASE_ID|Name" form used as the stored ID.
            dynamic xmlpart = modXLBI.GetCustomXMLPartForSerialisedXLBIObject(workbook, ReportTreeCustomXMLPartContainer.BASE_ID + "|" + Name);

            xmlpart.Delete();

        }

        private void DeleteTreeFromFileStorage(string Name)
        {
            string filePath = "";
            //Get the path + filename.tre from the treeName
            filePath = GetTreeFilePathForTreeName(Name);

            if (File.Exists(filePath))
            {
                File.Delete(filePath);
            }
            else
            {
                // File storage reports the full path in the message, workbook storage only the
                // tree name.
                throw new Exception(string.Format(LangResource.GetResValue("REPTREEDLL_ERRMSG_TREEFILE_NOTEXIST", "The file {0} does not exist"), filePath));

            }
        }

        public bool DoesTreeExist(string treeName)
        {
            // In file storage TreeList returns full paths, so the name is rebuilt into the same
            // path form before comparing. Comparison is case-insensitive; a path that differs only
            // in separators or casing of the folder still matches, but one given with a different
            // folder form does not.
            string[] treelist = TreeList();
            bool treeExists = false;

            foreach (string tree in treelist)
            {
                string treeToCompare = treeName;
                if (_useworkbookstorage == false)
                {
                    treeToCompare = this.WrapPath(_treeFilesPath) + treeName + ".tre";
                }

                if (treeToCompare.ToUpper() == tree.ToUpper())
                {
                    treeExists = true;
                    break;
                }
            }
            return treeExists;
        }

        private string GetTreeFilePathForTreeName(string treeName)
        {
            string filepath = this.WrapPath(_treeFilesPath);
            // With a null name only the wrapped folder path is returned, so later File.Exists on
            // it is false.
            if (treeName != null)
            {
                filepath = filepath + treeName;
                // The check is case-sensitive while DoesTreeExist ignores case, so a name ending
                // in ".TRE" gets a second extension here, e.g. "Sales.TRE" becomes
                // "Sales.TRE.tre".
                if (!treeName.EndsWith(".tre"))
                {
                    filepath = filepath + ".tre";
                }
            }
            return filepath;
        }
        /// <summary>
        /// Copies an existing reporting tree, returning a new ReportTreeEntity object
        /// </summary>
        /// <param name="treeNameToCopyFrom">Name of the tree to copy</param>
        /// <param name="treeNameToCopyTo">Name of the new tree</param>
        /// <returns>The copied reporting tree object, or null if no tree exists by the stored tree name</returns>
        public ReportTreeEntity CopyReportTree(string treeNameToCopyFrom, string treeNameToCopyTo)
        {
            ReportTreeEntity copiedTree = null;

            if (_useworkbookstorage)
            {
                //read the tree by name into a reporting tree reference/manager
                ReportTreeEntity theTree = new ReportTreeEntity(_wb, treeNameToCopyFrom);
                theTree.Name = treeNameToCopyTo;

                theTree.SaveToWorkbook(_wb, treeNameToCopyTo);

                copiedTree = theTree;
            }
            else
            {
                string tempSourceFilePath = GetTreeFilePathForTreeName(treeNameToCopyFrom);
                string tempTargetFilePath = GetTreeFilePathForTreeName(treeNameToCopyTo);

                // A missing source file gives a null result rather than an exception in file
                // storage.
                if (File.Exists(tempSourceFilePath))
                {
                    // File.Copy without overwrite throws if the target tree file already exists,
                    // so copying onto an existing name fails instead of replacing it.
                    File.Copy(tempSourceFilePath, tempTargetFilePath);

                    //read the tree by name into a reporting tree reference/manager
                    ReportTreeEntity theTree = new ReportTreeEntity(tempTargetFilePath);
                    // The copied file still holds the source name inside, so the name is changed
                    // and the file saved again over the copy.
                    theTree.Name = treeNameToCopyTo; //give it the new name

                    //now save the tree
                    theTree.Save(tempTargetFilePath);

                    copiedTree = theTree;
                }
            }
            return copiedTree;
        }

        /// <summary>
        /// Saves the current state of a reporting tree object with the TreeName specified.
        /// If the TreeName does not exist, the report tree will be created.
        /// </summary>
        /// <param name="reportTree">An existing Reporting Tree refernece/manager</param>
        /// <param name="storageTreeName">The name of the tree to store by </param>
        public void SaveReportTree(ReportTreeEntity reportTree, string storageTreeName) 
        {
            // NOTE: reportTree.Name is irrelevant ... it is used at (internal) run-time but 
            // nothing more - only teh storage tre nmae is used upon save.

            if (_useworkbookstorage)
            {
                // Only storageTreeName decides where the tree is stored; reportTree.Name is not
                // used for it.
                reportTree.SaveToWorkbook(_wb, storageTreeName);
            }
            else
            {
                reportTree.Save(GetTreeFilePathForTreeName(storageTreeName));
            }
        }

         

        private List<string> GetTreeNameListFromWorkbook(dynamic workbook)
        {
            List<string> treelist = new List<string>();

            // Office collections are 1-based, so the loops run from 1 through Count inclusive.
            for (int i = 1; i <= workbook.CustomXMLParts.Count; i++)
            {
                dynamic xmlpart = workbook.CustomXMLParts[i];
                if (xmlpart.DocumentElement.Attributes.Count > 0)
                {
                    for (int j = 1; j <= xmlpart.DocumentElement.Attributes.Count; j++)
                    {
                        // Only the first attribute named ID is examined; the break below stops the
                        // scan whether or not that ID carries the tree prefix.
                        if (xmlpart.DocumentElement.Attributes[j].BaseName.ToString().ToUpper() == "ID")
                        {
                            // Prefix and ID are compared upper-cased, so any part whose ID starts
                            // with BASE_ID counts as a tree and every NAME attribute on it is
                            // listed.
                            if (xmlpart.DocumentElement.Attributes[j].Text.ToString().ToUpper().StartsWith(ReportTreeCustomXMLPartContainer.BASE_ID.ToUpper()))
                            {
                                for (int k = 1; k <= xmlpart.DocumentElement.Attributes.Count; k++)
                                {
                                    if (xmlpart.DocumentElement.Attributes[k].BaseName.ToString().ToUpper() == "NAME")
                                    {
                                        treelist.Add(xmlpart.DocumentElement.Attributes[k].Text);
                                    }
                                }
                            }
                            break;
                        }
                    }
                }
            }
            return treelist;
        }

        private string WrapPath(string path)
        {
            // A null or empty path is returned unchanged, so tree paths then become bare relative
            // file names.
            if (String.IsNullOrEmpty(path))
                return path;

            // A trailing folder separator is added so names can be appended directly, e.g.
            // "c:\trees" becomes "c:\trees\" (on Unix "/trees" becomes "/trees/").
            string sRetVal = path;
            if (sRetVal.EndsWith(Path.DirectorySeparatorChar.ToString()) == false)
            {
                sRetVal += Path.DirectorySeparatorChar;
            }
            return sRetVal;
        }
    }
}
