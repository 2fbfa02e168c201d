/*
 * Backs the help window: it builds the topic tree, index, favorites, history and full-text search
 * over help pages kept in a Jet database file. On first run, when the database file is missing,
 * the constructor parses the XML index files into TreeViewModel items, creates the table with ADOX
 * and fills it with each page's HTML, title and plain text, plus the script files. It then always
 * reloads the item list from the database and rebuilds the tree from ParentID links. Pages are
 * served from the database by ReadHtmlFromDB, which inlines referenced scripts and rewrites
 * relative links to absolute paths. Search runs on a worker thread and sends its changes to bound
 * collections through the window's dispatcher. Favorites are read from the IsFavorite column when
 * the window loads and written back when it closes.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.OleDb;
using System.Linq;
using System.Net;
using System.Threading;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Threading;

using ADODB;
using ADOX;
using mshtml;
using HelpSystem.Command;
using System.IO;
using System.Collections.ObjectModel;
using System.Xml;

namespace HelpSystem
{
    /// <summary>
    /// View model bound by MainWindow; most setters raise change notifications through
    /// OnPropertyChanged from PropertyNotifyBase, and only when the value actually changes.
    /// </summary>
    class ViewModel : PropertyNotifyBase
    {
        #region Constructor
        /// <summary>
        /// Order matters here. HelpOriginPath must be set before DatabaseName is prefixed with it.
        /// The XML parse must fill AllFileList before CreateDatabase, because AddData writes
        /// exactly those items. Clearing AllFileList afterwards means the run-time list always
        /// comes from GetFileListFromDB. Items therefore carry database IDs and relative FilePath
        /// values whether or not the database was just built.
        /// </summary>
        public ViewModel(MainWindow root)
        {
            this.root = root;

            m_Nodes = new List<TreeViewModel>();
            _currentSelectItem = new TreeViewModel();
            m_FavoriteList = new ObservableCollection<TreeViewModel>();
            m_IndexFileList = new List<TreeViewModel>();
            AllFileList = new List<TreeViewModel>();
            m_HistoryList = new List<TreeViewModel>();
            m_SearchList = new ObservableCollection<TreeViewModel>();
            jsFiles = new List<OneFileContent>();

            // Help content lives under the startup folder, then the culture name, then Help, so
            // each culture has its own pages and its own database file.
            HelpOriginPath = System.Windows.Forms.Application.StartupPath + "\\" + App.m_Culture + "\\Help";

            // DatabaseName starts as its field initializer, a leading backslash plus the file
            // name; this turns it into a full path under HelpOriginPath.
            this.DatabaseName = HelpOriginPath + DatabaseName;
            m_SearchResultMessage = null;

            // The database acts as a cache built once. When the file already exists the XML files
            // are not read at all, so changes to them only appear after the database file is
            // removed.
            if (!File.Exists(DatabaseName))
            {
                getFilesFromXML();
                CreateDatabase();
                AllFileList.Clear();
            }
            GetFileListFromDB();

            // Rebuilds the tree from the flat list, starting at ParentId 0, which is the parent
            // given to top-level entries when parsing.
            m_Nodes = getTrees(0, AllFileList);

            // Favorites are saved when the window closes, and loaded, together with the initial
            // topic selection, once it has loaded.
            this.root.HelpUI.Closing += HelpUI_Closing;
            this.root.HelpUI.Loaded += HelpUI_Loaded;
            // The index panel shows only Index-category entries, with entries that share a name
            // merged.
            IndexFileList = RemoveDuplicateItem(AllFileList);
        }
        #endregion

        #region Fields
        MainWindow root;
        /// <summary>
        /// Holds only the file name until the constructor turns it into a full path.
        /// </summary>
        public string DatabaseName = @"\ZwHelp.mdb";
        public string DataTableName = @"HelpFileList";
        public List<TreeViewModel> AllFileList;
        /// <summary>
        /// Next id for parsed XML nodes; starting at 1 keeps 0 free as the parent id of top-level
        /// entries.
        /// </summary>
        int nListIndex = 1;
        const string HelpListFileIndexFile = @"ZALDELIXHelp.xml";
        /// <summary>
        /// Id given to merged index placeholders in RemoveDuplicateItem, which stand for several
        /// pages rather than one.
        /// </summary>
        const int DummyID = 100000;

        //For search function
        string m_SearchResultMessage = "";  //For search result list
        /// <summary>
        /// Text the search runs for; the worker thread reads it directly.
        /// </summary>
        string m_SearchText = "";  //For search result list
        string m_SearchResultCount = ""; //For search result list
        /// <summary>
        /// Records the last text searched by SearchInAllFiles2.
        /// </summary>
        string SearchedText;
        bool m_IsSearchEnable = true; //For search result list

        /// <summary>
        /// While false, ReadHtmlFromDB reloads cached script contents from the database on every
        /// call after the first.
        /// </summary>
        bool isReadjs = false;

        /// <summary>
        /// Cursor into HistoryList for the page shown; -1 means no history yet. AddHistoryList and
        /// the back and forward commands share it.
        /// </summary>
        int nCurrentIndex = -1;

        /// <summary>
        /// Cache of script file names and contents taken from the scripts rows, used to inline
        /// scripts into pages.
        /// </summary>
        List<OneFileContent> jsFiles;
        #endregion

        #region Public Properties
        List<TreeViewModel> m_Nodes;
        /// <summary>
        /// Top-level tree items; each item's children hang off that item's own Nodes list.
        /// </summary>
        public List<TreeViewModel> Nodes
        {
            get
            {
                return m_Nodes;
            }
            set
            {
                if (m_Nodes != value)
                {
                    m_Nodes = value;
                    OnPropertyChanged("Nodes");
                }
            }
        }

        string m_helpOriginPath;
        /// <summary>
        /// Root folder of the help content; setting it raises no change notification. Database
        /// paths are stored relative to it.
        /// </summary>
        public string HelpOriginPath
        {
            get
            {
                return m_helpOriginPath;
            }
            set
            {
                if (m_helpOriginPath != value)
                {
                    m_helpOriginPath = value;
                }
            }
        }


        List<TreeViewModel> m_HistoryList;
        /// <summary>
        /// Visited pages in order, walked by GoBackCommand and GoFowardCommand using nCurrentIndex
        /// as the cursor.
        /// </summary>
        public List<TreeViewModel> HistoryList
        {
            get
            {
                return m_HistoryList;
            }
            set
            {
                if (m_HistoryList != value)
                {
                    m_HistoryList = value;
                }
            }
        }

        /// <summary>
        /// Exposes nCurrentIndex; setting it raises no notification.
        /// </summary>
        public int CurrentIndex
        {
            get
            {
                return nCurrentIndex;
            }
            set
            {
                if (nCurrentIndex != value)
                {
                    nCurrentIndex = value;
                }
            }
        }

        TreeViewModel _currentSelectItem;
        /// <summary>
        /// Item the favorites commands act on; their CanExecute checks read it.
        /// </summary>
        public TreeViewModel CurrentSelectItem
        {
            get
            {
                return _currentSelectItem;
            }
            set
            {
                if (_currentSelectItem != value)
                {
                    _currentSelectItem = value;
                    OnPropertyChanged("CurrentSelectItem");

                }
            }
        }

        ObservableCollection<TreeViewModel> m_FavoriteList;
        /// <summary>
        /// Favorites shown in the list, persisted through the IsFavorite column by UpdateFavorite.
        /// </summary>
        public ObservableCollection<TreeViewModel> FavoriteList
        {
            get
            {
                return m_FavoriteList;
            }
            set
            {
                if (m_FavoriteList != value)
                {
                    m_FavoriteList = value;
                }
            }
        }

        ObservableCollection<TreeViewModel> m_SearchList;
        /// <summary>
        /// Search results; the worker thread changes them only through the dispatcher.
        /// </summary>
        public ObservableCollection<TreeViewModel> SearchList
        {
            get
            {
                return m_SearchList;
            }
            set
            {
                if (m_SearchList != value)
                {
                    m_SearchList = value;
                    OnPropertyChanged("SearchList");
                }
            }
        }

        List<TreeViewModel> m_IndexFileList;
        /// <summary>
        /// Flat, sorted index list built by RemoveDuplicateItem.
        /// </summary>
        public List<TreeViewModel> IndexFileList
        {
            get
            {
                return m_IndexFileList;
            }
            set
            {
                if (m_IndexFileList != value)
                {
                    m_IndexFileList = value;
                    OnPropertyChanged("IndexFileList");
                }
            }
        }

        public string SearchResultMessage
        {
            get
            {
                return m_SearchResultMessage;
            }
            set
            {
                if (m_SearchResultMessage != value)
                {
                    m_SearchResultMessage = value;
                    OnPropertyChanged("SearchResultMessage");
                }
            }
        }

        /// <summary>
        /// Setting this raises no change notification, so a value set in code does not reach bound
        /// controls.
        /// </summary>
        public string SearchText
        {
            get
            {
                return m_SearchText;
            }
            set 
            { 
                m_SearchText = value; 
            }
        }

        /// <summary>
        /// Notifies on every set, even when the text is unchanged.
        /// </summary>
        public string SearchResultCount
        {
            get
            {
                return m_SearchResultCount;
            }
            set
            {
                m_SearchResultCount = value;
                OnPropertyChanged("SearchResultCount");
            }
        }

        bool m_ShowSearchResultCount = false;
        public bool ShowSearchResultCount
        {
            get
            {
                return m_ShowSearchResultCount;
            }
            set
            {
                if (m_ShowSearchResultCount != value)
                {
                    m_ShowSearchResultCount = value;
                    OnPropertyChanged("ShowSearchResultCount");
                }
            }
        }

        bool m_IsSearching = false;
        /// <summary>
        /// Set true together with a status message in SeachText and when a search finds nothing;
        /// set false when a search starts clearing results and when results exist.
        /// </summary>
        public bool IsSearching
        {
            get
            {
                return m_IsSearching;
            }
            set
            {
                if (m_IsSearching != value)
                {
                    m_IsSearching = value;
                    OnPropertyChanged("IsSearching");
                }
            }
        }

        public bool IsSearchEnable
        {
            get
            {
                return m_IsSearchEnable;
            }
            set
            {
                if (m_IsSearchEnable != value)
                {
                    m_IsSearchEnable = value;
                    OnPropertyChanged("IsSearchEnable");
                }
            }
        }

        bool _isMenuSelected = false;
        public bool IsMenuSelected
        {
            get
            {
                return _isMenuSelected;
            }
            set
            {
                if (_isMenuSelected != value)
                {
                    _isMenuSelected = value;
                    OnPropertyChanged("IsMenuSelected");
                }
            }
        }

        bool _isSelected = false;
        public bool IsSelected
        {
            get
            {
                return _isSelected;
            }
            set
            {
                if (_isSelected != value)
                {
                    _isSelected = value;
                    OnPropertyChanged("IsSelected");
                }
            }
        }

        bool _isExpanded = false;
        public bool IsExpanded
        {
            get
            {
                return _isExpanded;
            }
            set
            {
                if (_isExpanded != value)
                {
                    _isExpanded = value;
                    OnPropertyChanged("IsExpanded");
                }
            }
        }

        bool _isShowContent = true;
        /// <summary>
        /// IsShowContent, IsShowIndex, IsShowFavorite and IsShowSearchResult choose the visible
        /// panel; the commands below set one of them true and the other three false.
        /// </summary>
        public bool IsShowContent
        {
            get
            {
                return _isShowContent;
            }
            set
            {
                if (_isShowContent != value)
                {
                    _isShowContent = value;
                    OnPropertyChanged("IsShowContent");
                }
            }
        }

        bool _isShowIndex = false;
        public bool IsShowIndex
        {
            get
            {
                return _isShowIndex;
            }
            set
            {
                if (_isShowIndex != value)
                {
                    _isShowIndex = value;
                    OnPropertyChanged("IsShowIndex");
                }
            }
        }

        bool _isShowFavorite = false;
        public bool IsShowFavorite
        {
            get
            {
                return _isShowFavorite;
            }
            set
            {
                if (_isShowFavorite != value)
                {
                    _isShowFavorite = value;
                    OnPropertyChanged("IsShowFavorite");
                }
            }
        }

        bool _isShowSearchResult = false;
        public bool IsShowSearchResult
        {
            get
            {
                return _isShowSearchResult;
            }
            set
            {
                if (_isShowSearchResult != value)
                {
                    _isShowSearchResult = value;
                    OnPropertyChanged("IsShowSearchResult");
                }
            }
        }

        bool _isEnableSearchList = true;
        /// <summary>
        /// Turned off while the worker thread fills SearchList and turned on again when it
        /// finishes.
        /// </summary>
        public bool IsEnableSearchList 
        {
            get
            {
                return _isEnableSearchList;
            }
            set
            {
                if (_isEnableSearchList != value)
                {
                    _isEnableSearchList = value;
                    OnPropertyChanged("IsEnableSearchList");
                }
            }
        }

        #endregion

        #region Private Function
        /// <summary>
        /// Depth-first search for the container of itemToFind below parentItem. Expanding the item
        /// and calling UpdateLayout first makes the ItemContainerGenerator create containers for
        /// the children; for a collapsed branch ContainerFromItem would otherwise return null. A
        /// branch that did not hold the item is collapsed again, so only the path to the found item
        /// stays open.
        /// </summary>
        private TreeViewItem GetItemFromHelpTree(TreeViewItem parentItem, TreeViewModel itemToFind)
        {
            TreeViewItem resultItem = null;
            parentItem.IsExpanded = true;
            parentItem.UpdateLayout();

            resultItem = parentItem.ItemContainerGenerator.ContainerFromItem(itemToFind) as TreeViewItem;

            if (resultItem != null)
            {
                return resultItem;
            }
            else
            {
                // Not a direct child, so recurse into each child container in order and stop at
                // the first hit.
                for (int idx = 0; idx < parentItem.Items.Count; idx++)
                {
                    TreeViewItem tvi = parentItem.ItemContainerGenerator.ContainerFromIndex(idx) as TreeViewItem;

                    if (tvi != null)
                    {
                        resultItem = GetItemFromHelpTree(tvi, itemToFind);
                        if (resultItem != null)
                        {
                            break;
                        }
                    }
                }
            }
            if (resultItem == null && parentItem.IsExpanded == true)
            {
                parentItem.IsExpanded = false;
            }
            return resultItem;
        }

        /// <summary>
        /// Tries the tree's top level first; otherwise it searches only below the first top-level
        /// item, so an item under any other root yields null.
        /// </summary>
        public TreeViewItem FindItemInHelptree(TreeViewModel itemToFind)
        {
            TreeViewItem resultItem = root.HelpFileTree.ItemContainerGenerator.ContainerFromItem(itemToFind) as TreeViewItem;

            if (resultItem == null)
            {
                resultItem = root.HelpFileTree.ItemContainerGenerator.ContainerFromIndex(0) as TreeViewItem;
                if (resultItem != null && resultItem.Items.Count > 0)
                {
                    resultItem = GetItemFromHelpTree(resultItem, itemToFind);
                }
            }
            return resultItem;
        }

        /// <summary>
        /// Selects the page named by root.strTopic at start-up. With no topic, the first root item
        /// is selected and expanded. With a topic, the lookup is queued at Loaded priority so the
        /// tree's containers exist when it runs.
        /// </summary>
        public void ExpandToTopic()
        {
            TreeViewItem tvi = null;
            if (IsShowContent == false)
            {
                ShowContentCommand.Execute(null);
            }

            if (root.strTopic == null || root.strTopic == "")
            {
                tvi = root.HelpFileTree.ItemContainerGenerator.ContainerFromIndex(0) as TreeViewItem;
                if (tvi != null)
                {
                    tvi.IsSelected = true;
                    tvi.IsExpanded = true;
                    tvi.Focus();
                    return;
                }
            }
            else
            {
                root.HelpUI.Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Loaded,
                            (ThreadStart)delegate()
                            {
                                if (root.strTopic != null)
                                {
                                    // A KeyName attribute from XML is stored upper-cased, so the
                                    // topic is upper-cased to compare; the match is exact.
                                    // Example: topic "line" finds an entry whose KeyName is
                                    // "LINE".
                                    var oneItem = AllFileList.FindAll(pItem => pItem.KeyName == root.strTopic.ToUpper());
                                    if (oneItem.Count == 1)
                                    {
                                        ShowContentCommand.Execute(null);
                                        tvi = FindItemInHelptree(oneItem[0]);
                                        // If the item has no container, fall back to the first
                                        // root item.
                                        tvi = tvi == null ? root.HelpFileTree.ItemContainerGenerator.ContainerFromIndex(0) as TreeViewItem : tvi;
                                        if (tvi != null)
                                        {
                                            tvi.IsSelected = true;
                                            tvi.IsExpanded = true;
                                            tvi.Focus();
                                            return;
                                        }
                                    }
                                    else if (oneItem.Count > 1)
                                    {
                                        // Several entries share the key, so all of them are listed
                                        // as search results. FileName stands in where Title is
                                        // missing, and the first result is focused so the user can
                                        // pick one.
                                        SearchList.Clear();
                                        foreach (TreeViewModel item in oneItem)
                                        {
                                            item.Title = item.Title != null ? item.Title : item.FileName;
                                            SearchList.Add(item);
                                        }
                                        ShowSearchResultCommand.Execute(null);
                                        root.ResultList.SelectedIndex = 0;
                                        root.ResultList.Focus();
                                    }
                                }
                            }
                );
            }
        }


        /// <summary>
        /// Runs the topic selection, then queues the favorites load at Normal priority; the
        /// dispatcher runs it ahead of the Loaded-priority topic lookup queued by ExpandToTopic.
        /// </summary>
        void HelpUI_Loaded(object sender, RoutedEventArgs e)
        {
            ExpandToTopic();

            root.HelpUI.Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Normal,
                (ThreadStart)delegate()
                {
                    SearchFavoriteList();
                }
            );
        }

        /// <summary>
        /// Writes the favorites back to the database before the window goes away.
        /// </summary>
        void HelpUI_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            UpdateFavorite();
        }

        /// <summary>
        /// Builds the tree recursively. Items whose ParentId equals parentId become children, and
        /// only the remaining items are passed down. Procedure-category items stay out of the tree
        /// but remain in the flat list, and an item whose parent id matches no item is not placed.
        /// Example: ids 1 (parent 0), 2 (parent 1) and 3 (parent 2). getTrees(0) keeps [1] and
        /// passes [2,3]; getTrees(1) keeps [2] and passes [3]; getTrees(2) keeps [3].
        /// </summary>
        public List<TreeViewModel> getTrees(int parentId, List<TreeViewModel> nodes)
        {
            var tmpListItem = nodes.Where(x => x.ParentId == parentId && x.Category != Categories.Procedure).ToList();
            var arrayNodes = nodes.Where(x => x.ParentId != parentId && x.Category != Categories.Procedure).ToList();

            foreach (var groupItem in tmpListItem)
            {
                groupItem.Nodes = getTrees(groupItem.id, arrayNodes);
            }

            return tmpListItem;
        }

        /*Get items from XML files*/
        public void getFilesFromXML()
        {
            // Parses the index file named by HelpListFileIndexFile under HelpOriginPath into Nodes
            // and AllFileList; nothing happens when that file is missing.
            string strFilesPath = HelpOriginPath + "\\" + HelpListFileIndexFile;

            if (System.IO.File.Exists(strFilesPath))
            {
                XmlDocument xmlDoc = new XmlDocument();
                xmlDoc.Load(strFilesPath);

                XmlNode nRootNode = xmlDoc.SelectSingleNode("root");
                TreeViewModel FileInfo = new TreeViewModel();

                // A root of Type Folder only points, through its Local attribute, at another XML
                // file whose CommandRoot becomes the single top-level item. Otherwise the root
                // element itself is that item, and its children are read by GetIndexInfo, which
                // can follow further Folder references.
                if (nRootNode.Attributes["Type"].Value == "Folder")
                {
                    strFilesPath = HelpOriginPath + "\\" + nRootNode.Attributes["Local"].Value;
                    if (System.IO.File.Exists(strFilesPath))
                    {
                        xmlDoc.Load(strFilesPath);

                        XmlNode nCommandRootNode = xmlDoc.SelectSingleNode("CommandRoot");
                        GetSingleNodeInfo(FileInfo, nCommandRootNode, 0);
                        
                        Nodes.Add(FileInfo);
                        AllFileList.Add(FileInfo);
                        if (nCommandRootNode.ChildNodes.Count > 0)
                        {
                            // Nodes.Last() is the FileInfo just added, so children go into its own
                            // Nodes list and carry its id as their parent.
                            GetChildNodeInfo(Nodes.Last().Nodes, nCommandRootNode, FileInfo.id);
                        }
                    }
                }
                else
                {
                    GetSingleNodeInfo(FileInfo, nRootNode, 0);

                    Nodes.Add(FileInfo);
                    AllFileList.Add(FileInfo);
                    if (nRootNode.ChildNodes.Count > 0)
                    {
                        GetIndexInfo(Nodes.Last().Nodes, nRootNode, Nodes[0].id);
                    }

                }
            }
        }

        /// <summary>
        /// Walks the index file's children, adding every item both to the given tree list and to
        /// AllFileList. A Folder node loads the XML file named by its Local attribute and adds that
        /// file's CommandRoot as one item, whose descendants are read by GetChildNodeInfo. A Folder
        /// node whose file is missing is skipped along with its children. Any other node is added
        /// directly, and its children are walked by this method again.
        /// </summary>
        private void GetIndexInfo(List<TreeViewModel> FileList, XmlNode parentNode, int nParentIndex)
        {
            foreach (XmlNode nNode in parentNode.ChildNodes)
            {
                if (nNode.Attributes["Type"].Value == "Folder")
                {
                    string strFilePath = HelpOriginPath + "\\" + nNode.Attributes["Local"].Value;

                    if (System.IO.File.Exists(strFilePath))
                    {
                        TreeViewModel FileInfo = new TreeViewModel();

                        XmlDocument xmlDoc = new XmlDocument();
                        xmlDoc.Load(strFilePath);

                        XmlNode nCommandRootNode = xmlDoc.SelectSingleNode("CommandRoot");
                        GetSingleNodeInfo(FileInfo, nCommandRootNode, nParentIndex);

                        FileList.Add(FileInfo);
                        AllFileList.Add(FileInfo);
                        if (nCommandRootNode.ChildNodes.Count > 0)
                        {
                            GetChildNodeInfo(FileList.Last().Nodes, nCommandRootNode, FileInfo.id);
                        }
                    }
                }
                else
                {
                    TreeViewModel FileInfo = new TreeViewModel();

                    GetSingleNodeInfo(FileInfo, nNode, nParentIndex);

                    FileList.Add(FileInfo);
                    AllFileList.Add(FileInfo);
                    if (nNode.ChildNodes.Count > 0)
                    {
                        GetIndexInfo(FileList.Last().Nodes, nNode, FileInfo.id);
                    }
                }
            }
        }

        private string GetFullPath(string path)
        {
            string fullPath;
            if (!string.IsNullOrEmpty(path))
            {          
                fullPath = "file:///" + HelpOriginPath + "\\" + path;
            }
            else
                fullPath = null;

            return fullPath;
        }

        private string GetRelativePath(string path)
        {
            string relativePath = null;
            if (path != null)
            {
                relativePath = path.Replace("file:///", "");
                relativePath = relativePath.Replace("/", "\\");
                relativePath = relativePath.Replace(HelpOriginPath + "\\", ""); 
            }
            return relativePath;
        }

        /// <summary>
        /// Copies one XML node's attributes into NodeInfo and gives it the next id from nListIndex,
        /// so ids follow parse order across all files. Missing attributes give 0 or null, and
        /// Category 0 is cast to Categories as it is. KeyName is upper-cased, but when it is absent
        /// the Title attribute is used as it stands, without upper-casing.
        /// </summary>
        private void GetSingleNodeInfo(TreeViewModel NodeInfo, XmlNode nNode, int nParentIndex)
        {
            NodeInfo.id = nListIndex++;
            NodeInfo.ParentId = nParentIndex;
            NodeInfo.ImageType = nNode.Attributes["ImageNumber"] != null ? Convert.ToInt32(nNode.Attributes["ImageNumber"].Value) : 0;
            NodeInfo.FileName = nNode.Attributes["Name"] != null ? nNode.Attributes["Name"].Value : null;
            NodeInfo.FilePath = GetFullPath(nNode.Attributes["Local"] != null ? nNode.Attributes["Local"].Value : null);
            NodeInfo.Position = nNode.Attributes["Position"] != null ? nNode.Attributes["Position"].Value : null;
            NodeInfo.Category = (Categories)(nNode.Attributes["Category"] != null ? Convert.ToInt32(nNode.Attributes["Category"].Value) : 0);
            NodeInfo.KeyName = nNode.Attributes["KeyName"] != null ? nNode.Attributes["KeyName"].Value.ToUpper() : null;
            if (NodeInfo.KeyName == null)
            {
                NodeInfo.KeyName = nNode.Attributes["Title"] != null ? nNode.Attributes["Title"].Value : null;
            }
        }

        /// <summary>
        /// Adds every child of parentNode and recurses into that child's children. Unlike
        /// GetIndexInfo it treats Folder nodes as ordinary items.
        /// </summary>
        private void GetChildNodeInfo(List<TreeViewModel> FileList, XmlNode parentNode, int nParentIndex)
        {
            foreach (XmlNode nNode in parentNode.ChildNodes)
            {
                TreeViewModel FileInfo = new TreeViewModel();

                GetSingleNodeInfo(FileInfo, nNode, nParentIndex);

                FileList.Add(FileInfo);
                AllFileList.Add(FileInfo);
                if (nNode.ChildNodes.Count > 0)
                {
                    GetChildNodeInfo(FileList.Last().Nodes, nNode, FileInfo.id);
                }
            }
        }
        #endregion

        #region ICommand
        RelayCommand _addFavoriteCommand;
        /// <summary>
        /// Enabled only when the selected item has a FilePath and is not already in FavoriteList.
        /// </summary>
        public ICommand AddFavoriteCommand
        {
            get
            {
                if (_addFavoriteCommand == null)
                {
                    // An item without a Title but with a path is replaced by its database record,
                    // which carries the page title; otherwise the selected item itself is added.
                    // Title falls back to FileName, then the favorites panel is shown and the new
                    // entry selected.
                    _addFavoriteCommand = new RelayCommand(param =>
                    {
                        TreeViewModel Item = new TreeViewModel();
                        if (CurrentSelectItem.Title == null)
                        {
                            if (CurrentSelectItem.FilePath != null)
                            {
                                Item = GetFileInfoFromDB(CurrentSelectItem);
                            }
                        }
                        else
                            Item = CurrentSelectItem;

                        if (Item.Title == null)
                        {
                            Item.Title = Item.FileName;
                        }
                        FavoriteList.Add(Item);
                        IsShowFavorite = true;
                        IsShowContent = false;
                        IsShowIndex = false;
                        IsShowSearchResult = false;

                        root.HelpFavorList.SelectedItem = Item;
                        root.HelpFavorList.Focus();
                    }, param => !m_FavoriteList.Contains(CurrentSelectItem) &&
                                CurrentSelectItem != null && CurrentSelectItem.FilePath != null);
                }
                return _addFavoriteCommand;
            }
        }

        RelayCommand _deletefromFavoritCommand;
        public ICommand DeletefromFavoritCommand
        {
            get
            {
                if (_deletefromFavoritCommand == null)
                {
                    // Removes the selected item. The selection moves to the first remaining
                    // favorite, or to null when the list is empty. Enabled only while the selected
                    // item is in the list.
                    _deletefromFavoritCommand = new RelayCommand(param =>
                    {
                        FavoriteList.Remove(CurrentSelectItem);
                        if (FavoriteList.Count() >= 1)
                        {
                            CurrentSelectItem = FavoriteList.First();

                            root.HelpFavorList.SelectedItem = CurrentSelectItem;
                            root.HelpFavorList.Focus();
                        }
                        else
                            CurrentSelectItem = null;
                    }, param => m_FavoriteList.Contains(CurrentSelectItem) &&
                                CurrentSelectItem != null && CurrentSelectItem.FilePath != null);
                }
                return _deletefromFavoritCommand;
            }
        }

        RelayCommand _showContentCommand;
        public ICommand ShowContentCommand
        {
            get
            {
                if (_showContentCommand == null)
                {
                    _showContentCommand = new RelayCommand(param =>
                    {
                        IsShowContent = true;
                        IsShowFavorite = false;
                        IsShowIndex = false;
                        IsShowSearchResult = false;

                        
                    });
                }
                return _showContentCommand;
            }
        }

        RelayCommand _showIndexCommand;
        public ICommand ShowIndexCommand
        {
            get
            {
                if (_showIndexCommand == null)
                {
                    _showIndexCommand = new RelayCommand(param =>
                    {
                        IsShowIndex = true;
                        IsShowFavorite = false;
                        IsShowContent = false;
                        IsShowSearchResult = false;
                    });
                }
                return _showIndexCommand;
            }
        }

        RelayCommand _showFavoriteCommand;
        public ICommand ShowFavoriteCommand
        {
            get
            {
                if (_showFavoriteCommand == null)
                {
                    _showFavoriteCommand = new RelayCommand(param =>
                    {
                        IsShowFavorite = true;
                        IsShowContent = false;
                        IsShowIndex = false;
                        IsShowSearchResult = false;
                    });
                }
                return _showFavoriteCommand;
            }
        }

        RelayCommand _showSearchResultCommand;
        public ICommand ShowSearchResultCommand
        {
            get
            {
                if (_showSearchResultCommand == null)
                {
                    _showSearchResultCommand = new RelayCommand(param =>
                    {
                        IsShowSearchResult = true;
                        IsShowFavorite = false;
                        IsShowContent = false;
                        IsShowIndex = false;
                        
                    });
                }
                return _showSearchResultCommand;
            }
        }

        RelayCommand _goBackCommand;
        public ICommand GoBackCommand
        {
            get
            {
                if (_goBackCommand == null)
                {
                    // Moves the history cursor one step back, staying at 0, shows that page, and
                    // syncs the selection in both the view model and the window. CanExecute
                    // requires more than one entry and a cursor above 0.
                    _goBackCommand = new RelayCommand(param =>
                    {
                        nCurrentIndex = nCurrentIndex == 0 ? nCurrentIndex : nCurrentIndex - 1;
                        root.ShowHtmContent(HistoryList[nCurrentIndex]);

                        CurrentSelectItem = HistoryList[nCurrentIndex];
                        root.CurrentSelectItem = HistoryList[nCurrentIndex];
                    }, param => HistoryList.Count() > 1 && nCurrentIndex != 0);
                }
                return _goBackCommand;
            }
        }

        RelayCommand _goFowardCommand;
        public ICommand GoFowardCommand
        {
            get
            {
                if (_goFowardCommand == null)
                {
                    // CanExecute allows this only while the cursor is below the last index, so the
                    // step lands inside the list. Example: with 3 entries and the cursor at 1, it
                    // moves to 2 and the command is then disabled.
                    _goFowardCommand = new RelayCommand(param =>
                    {
                        nCurrentIndex = nCurrentIndex == HistoryList.Count() ? nCurrentIndex : nCurrentIndex + 1;
                        root.ShowHtmContent(HistoryList[nCurrentIndex]);

                        CurrentSelectItem = HistoryList[nCurrentIndex];
                        root.CurrentSelectItem = HistoryList[nCurrentIndex];
                    }, param => HistoryList.Count() > 1 && nCurrentIndex < (HistoryList.Count() - 1));
                }
                return _goFowardCommand;
            }
        }

        //remove the duplicate item
        private List<TreeViewModel> RemoveDuplicateItem(List<TreeViewModel> FileList)
        {
            // Builds the index list from Index-category items only. Duplicate names are counted
            // over the full list, including other categories. A FileName used more than once
            // becomes a single placeholder holding just that FileName and DummyID; a unique name
            // keeps its own item. Example: two items named "Copy" and one named "Move" give a
            // "Copy" placeholder and the "Move" item. The result is sorted with DinoCompare.
            List<TreeViewModel> FileList1 = new List<TreeViewModel>();
            foreach (TreeViewModel nFile in FileList)
            {
                if (nFile.Category == Categories.Index)
                {
                    if (FileList.FindAll(File => File.FileName == nFile.FileName).Count > 1)
                    {
                        if (FileList1.Find(oneItem => oneItem.FileName == nFile.FileName) == null)
                        {
                            TreeViewModel oneItem = new TreeViewModel();
                            oneItem.FileName = nFile.FileName;
                            oneItem.id = DummyID;
                            FileList1.Add(oneItem);
                        }
                    }
                    else
                    {
                        FileList1.Add(nFile);
                    }
                }
            }
            DinoCompare nDinoCompare = new DinoCompare();
            FileList1.Sort(nDinoCompare);

            return FileList1;
        }
        
        RelayCommand _searchCommand;
        public ICommand SearchCommand
        {
            get
            {
                if (_searchCommand == null)
                {
                    _searchCommand = new RelayCommand(param =>
                    {
                        SeachText();
                    });
                }
                return _searchCommand;
            }
        }

        /// <summary>
        /// Starts a search unless the text is empty. It shows the results panel, disables
        /// searching, sets the searching message, and runs SearchTextInAllFiles on a new thread so
        /// database and HTML work stays off the UI thread.
        /// </summary>
        private void SeachText()
        {
            if (m_SearchText == "")
                return;

            ShowSearchResultCommand.Execute(null);
            IsSearching = true;
            IsSearchEnable = false;
            SearchResultMessage = HelpSystemResourceUtil.GetString("IDS_SEARCHING_TEXT");

            Thread SubThread = new Thread(new ThreadStart(SearchTextInAllFiles));
            SubThread.Start();
        }
        #endregion

        #region Database functions
        /// <summary>
        /// Creates the Jet database file and the table, then fills it through AddData. Exceptions
        /// from creating the file or appending the table are caught and ignored.
        /// </summary>
        public void CreateDatabase()
        {
            if (!File.Exists(DatabaseName))
            {
                ADOX.Catalog catlog = new ADOX.Catalog();
                string strCreateString =
                     "Provider=Microsoft.Jet.OLEDB.4.0" +
                     ";Data Source=" + DatabaseName + ";";

                try
                {
                    catlog.Create(strCreateString);
                }
                catch
                {

                }

                string m_strConnectionString =
                    "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + DatabaseName;

                ADODB.Connection myConnection = new ADODB.ConnectionClass();
                // ADOX appends tables through the catalog's ActiveConnection, so an ADODB
                // connection to the new file is opened for it.
                myConnection.Open(m_strConnectionString, null, null, -1);

                catlog.ActiveConnection = myConnection;

                ADOX.Table myTable = new ADOX.Table();

                myTable.ParentCatalog = catlog;
                myTable.Name = DataTableName;


                // ID is an auto-increment integer and becomes the primary key; rows read back use
                // it as TreeViewModel.id.
                ADOX.Column IDLabel = new ADOX.Column();
                IDLabel.ParentCatalog = catlog;
                IDLabel.Type = ADOX.DataTypeEnum.adInteger;
                IDLabel.Name = "ID";
                // Zero-length strings are disallowed for ID, FilePath, FileName, KeyName and
                // Title; Category and SubTitle are marked nullable.
                IDLabel.Properties["Jet OLEDB:Allow Zero Length"].Value = false;
                IDLabel.Properties["AutoIncrement"].Value = true;
                myTable.Columns.Append(IDLabel,
                    ADOX.DataTypeEnum.adInteger, 0);

                ADOX.Column FilePathLabel = new ADOX.Column();
                FilePathLabel.ParentCatalog = catlog;
                FilePathLabel.Name = "FilePath";
                FilePathLabel.Properties["Jet OLEDB:Allow Zero Length"].Value = false;
                myTable.Columns.Append(FilePathLabel,
                    ADOX.DataTypeEnum.adVarWChar, 256);


                ADOX.Column FileNameLabel = new ADOX.Column();
                FileNameLabel.ParentCatalog = catlog;
                FileNameLabel.Name = "FileName";
                FileNameLabel.Properties["Jet OLEDB:Allow Zero Length"].Value = false;
                myTable.Columns.Append(FileNameLabel,
                    ADOX.DataTypeEnum.adVarWChar, 0);

                ADOX.Column KeyNameLabel = new ADOX.Column();
                KeyNameLabel.ParentCatalog = catlog;
                KeyNameLabel.Name = "KeyName";
                KeyNameLabel.Properties["Jet OLEDB:Allow Zero Length"].Value = false;
                myTable.Columns.Append(KeyNameLabel,
                    ADOX.DataTypeEnum.adVarWChar, 0);

                ADOX.Column TitleLabel = new ADOX.Column();
                TitleLabel.ParentCatalog = catlog;
                TitleLabel.Name = "Title";
                TitleLabel.Properties["Jet OLEDB:Allow Zero Length"].Value = false;
                myTable.Columns.Append(TitleLabel,
                    ADOX.DataTypeEnum.adVarWChar, 0);

                ADOX.Column CategoryLabel = new ADOX.Column();
                CategoryLabel.ParentCatalog = catlog;
                CategoryLabel.Name = "Category";
                CategoryLabel.Attributes = ADOX.ColumnAttributesEnum.adColNullable;
                myTable.Columns.Append(CategoryLabel,
                    ADOX.DataTypeEnum.adInteger, 0);

                ADOX.Column SubTitleLabel = new ADOX.Column();
                SubTitleLabel.ParentCatalog = catlog;
                SubTitleLabel.Name = "SubTitle";
                SubTitleLabel.Attributes = ADOX.ColumnAttributesEnum.adColNullable;
                myTable.Columns.Append(SubTitleLabel,
                    ADOX.DataTypeEnum.adVarWChar, 0);

                // AddData fills Body with the page's plain text, which search queries, or with
                // "js" for script rows; Html holds the full source. ParentID 65535 marks script
                // rows.
                myTable.Columns.Append("Body", ADOX.DataTypeEnum.adLongVarWChar, 0);
                myTable.Columns.Append("Html", ADOX.DataTypeEnum.adLongVarWChar, 0);
                myTable.Columns.Append("ParentID", ADOX.DataTypeEnum.adInteger, 9);

                // Persists the favorites list between sessions.
                myTable.Columns.Append("IsFavorite", ADOX.DataTypeEnum.adBoolean, 0);


                myTable.Keys.Append("PrimaryKey", ADOX.KeyTypeEnum.adKeyPrimary,
                    "ID", "", "");

                try
                {
                    catlog.Tables.Append(myTable);
                }
                catch
                {
                }

                myTable = null;
                catlog = null;

                // The table exists now; AddData opens its own OleDb connection to fill it.
                myConnection.Close();

                AddData();
            }
        }

        /*Add all files's title, keyname, content, FilePath into database*/
        public void AddData()
        {
            // Fills the table in one batch. Rows are added to a DataSet filled from the new table,
            // and OleDbCommandBuilder supplies the INSERT command used by the single Update call
            // at the end. An exception before Update means no row is written; it is shown in a
            // message box.
            OleDbConnection nOleDbConnection = new OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + DatabaseName);
            OleDbDataAdapter nOleDbDataAdapt = new OleDbDataAdapter("select * from " + DataTableName, nOleDbConnection);
            DataSet ds = new DataSet();

            try
            {
                nOleDbConnection.Open();

                nOleDbDataAdapt.Fill(ds, DataTableName);
                OleDbCommandBuilder objCommandBuilder = new OleDbCommandBuilder(nOleDbDataAdapt);


                foreach (TreeViewModel nfileInfo in AllFileList)
                {
                    if (nfileInfo.FilePath != null && System.IO.File.Exists(nfileInfo.FilePath.Replace("file:///", "")))
                    {
                        DataRow drow = ds.Tables[DataTableName].NewRow();

                        drow["FileName"] = nfileInfo.FileName;
                        drow["KeyName"] = nfileInfo.KeyName;
                        drow["ParentID"] = nfileInfo.ParentId;
                        // Paths are stored relative to HelpOriginPath, the form every later lookup
                        // queries by.
                        string strFilePath = nfileInfo.FilePath.Replace("file:///" + HelpOriginPath + "\\", "");
                        drow["FilePath"] = strFilePath;
                        drow["IsFavorite"] = false;
                        drow["Category"] = (int)nfileInfo.Category;
                        drow["SubTitle"] = (object)nfileInfo.Position ?? DBNull.Value;

                        // WebClient reads the file URI, and MSHTML parses the markup so the page
                        // title and body text can be stored. The title is also written back into
                        // the in-memory item.
                        WebClient client = new WebClient();
                        string strContent = client.DownloadString(nfileInfo.FilePath);
                        IHTMLDocument2 doc = new HTMLDocumentClass();

                        doc.write(strContent);
                        drow["Title"] = nfileInfo.Title = doc.title;
                        drow["Body"] = doc.body.innerText;
                        drow["Html"] = strContent;
                        doc.close();

                        ds.Tables[DataTableName].Rows.Add(drow);
                    }
                }

                // Each .js file in the scripts folder becomes a row with ParentID 65535 and Body
                // "js". GetFileListFromDB skips these rows, and ReadJS finds them by that Body
                // value.
                DirectoryInfo allFiledir = new DirectoryInfo(HelpOriginPath + @"\scripts");
                foreach (FileInfo file in allFiledir.GetFiles())
                {
                    if (file.Name != @".\" && file.Name != @"..\" && file.Extension == ".js")
                    {
                        // Reads line by line and rejoins with CRLF, so the stored text always uses
                        // CRLF line ends, including one after the last line.
                        StreamReader rdr = new StreamReader(new FileStream(file.FullName, FileMode.Open, FileAccess.Read), System.Text.Encoding.UTF8);
                        String ContentOfFile = null;
                        string strNextLine = null;
                        while ((strNextLine = rdr.ReadLine()) != null)
                        {
                            ContentOfFile = ContentOfFile + strNextLine + "\r\n";
                        }
                        rdr.Close();

                        DataRow drow = ds.Tables[DataTableName].NewRow();

                        drow["FileName"] = file.Name;
                        drow["KeyName"] = file.Name;
                        drow["ParentID"] = 65535;
                        string strFilePath = "scripts" + "\\" + file.Name;
                        drow["FilePath"] = strFilePath;
                        drow["Title"] = file.Name;
                        drow["Body"] = "js";
                        drow["Html"] = ContentOfFile;

                        ds.Tables[DataTableName].Rows.Add(drow);
                    }
                }
                // Writes every new row in one call, then accepts the changes so the DataSet holds
                // no pending rows.
                nOleDbDataAdapt.Update(ds, DataTableName);
                ds.AcceptChanges();
            }
            catch (Exception ex)
            {
                System.Windows.Forms.MessageBox.Show(ex.Message);
            }
            finally
            {
                nOleDbDataAdapt.Dispose();
                nOleDbConnection.Dispose();
                nOleDbConnection.Close();
            }
        }

        /*Search text from html content*/
        void SearchInAllFiles2()
        {
            // Searches the in-memory AllFileList rather than the database. An item matches when
            // its Title, or failing that its strHtmlInnerText, contains the search text, ignoring
            // case. List changes are sent through the dispatcher because SearchList belongs to the
            // UI thread.
            root.HelpUI.Dispatcher.Invoke(DispatcherPriority.Normal,
                (ThreadStart)delegate()
                {
                    IsSearching = false;
                    SearchList.Clear();
                }
            );

            foreach (TreeViewModel nfileInfo in AllFileList)
            {
                if (nfileInfo.Title != null && nfileInfo.Title.ToLower().Contains(m_SearchText.ToLower()))
                {
                    AddItemtoResultList(nfileInfo);
                }

                else if (nfileInfo.strHtmlInnerText != null &&
                    nfileInfo.strHtmlInnerText.ToLower().Contains(m_SearchText.ToLower()))
                {
                    AddItemtoResultList(nfileInfo);
                }
            }
            if (SearchList.Count == 0)
            {
                IsSearching = true;
                SearchResultMessage = HelpSystemResourceUtil.GetString("IDS_SEARCH_NONE");
            }
            SearchedText = m_SearchText;

            IsSearchEnable = true;
        }

        private void AddItemtoResultList(TreeViewModel item)
        {
            // Invoke blocks until the UI thread has added the item, so results keep the order in
            // which they were found.
            root.HelpUI.Dispatcher.Invoke(DispatcherPriority.Normal,
                (ThreadStart)delegate()
                {
                    SearchList.Add(item);
                }
            );
        }

        /// <summary>
        /// Records a visited page; the first page goes in at index 0. A page whose FilePath differs
        /// from the current entry, ignoring case, drops every entry after the cursor, then is
        /// appended and becomes current. Example: history A,B,C with the cursor at 0 after two back
        /// steps; opening D removes B and C, giving A,D with the cursor at 1. When the FilePath
        /// equals the current entry's and the cursor is inside the list, nothing is added.
        /// </summary>
        public void AddHistoryList(TreeViewModel item)
        {
            if (item != null)
            {
                if (HistoryList.Count != 0)
                {
                    if (String.Compare(item.FilePath, m_HistoryList[nCurrentIndex].FilePath, StringComparison.OrdinalIgnoreCase) != 0 &&
                        nCurrentIndex != m_HistoryList.Count)
                    {
                        m_HistoryList.RemoveRange(nCurrentIndex + 1, m_HistoryList.Count - nCurrentIndex - 1);

                        m_HistoryList.Add(item);

                        nCurrentIndex++;
                    }
                    else
                    {
                        if (item != m_HistoryList[nCurrentIndex] &&
                            nCurrentIndex == m_HistoryList.Count)
                        {
                            m_HistoryList.Add(item);
                            nCurrentIndex++;
                        }
                    }
                }
                else
                {
                    m_HistoryList.Add(item);
                    nCurrentIndex++;
                }
            }
        }

        /// <summary>
        /// Returns page HTML ready to display. It is fetched by ReadHtml, scripts the page
        /// references are inlined from jsFiles, and relative links are rewritten to absolute paths
        /// from the page's folder. Returns null when no row is found.
        /// </summary>
        public string ReadHtmlFromDB(TreeViewModel item)
        {
            string strFileContent = ReadHtml(item);

            // Loads the script cache on first use; later calls reload each cached script's content
            // while isReadjs is false.
            if (jsFiles.Count() == 0)
            {
                ReadJS();
            }
            else if (isReadjs == false)
            {
                ReadJS(true);
            }
            string strJSContent = null;

            // Each cached script the page mentions after a slash, a quote or a backslash has the
            // script element around its first mention replaced by an inline block. Example: with
            // a.js cached, <script src="../../scripts/a.js"></script> is cut from its "<script"
            // start through "</script>" (9 characters, hence the +9), and the file's text goes in
            // its place. With no closing tag after the mention, the inline block is appended at
            // the end.
            for (int nNum=0; strFileContent != null && nNum< jsFiles.Count(); nNum++)
            {
                strJSContent = @"
<Script>" + jsFiles[nNum].strFileContent + "</Script>";
                int nIndex = strFileContent.IndexOf(jsFiles[nNum].strFileName, StringComparison.OrdinalIgnoreCase);
                int nStartIndex = 0;
                int nEndIndex = 0;

                if (nIndex != -1 && (strFileContent.IndexOf("/" + jsFiles[nNum].strFileName, StringComparison.OrdinalIgnoreCase) != -1 ||
                    strFileContent.IndexOf("\"" + jsFiles[nNum].strFileName, StringComparison.OrdinalIgnoreCase) != -1 ||
                    strFileContent.IndexOf("\\" + jsFiles[nNum].strFileName, StringComparison.OrdinalIgnoreCase) != -1))
                {
                    nStartIndex = strFileContent.LastIndexOf("<script", nIndex, StringComparison.OrdinalIgnoreCase);
                    if (nStartIndex != -1)
                    {
                        nEndIndex = strFileContent.IndexOf("</script>", nIndex, StringComparison.OrdinalIgnoreCase);
                        if (nEndIndex != -1)
                        {
                            string strHeadPart = strFileContent.Substring(0, nStartIndex);
                            string strEndPart = strFileContent.Substring(nEndIndex + 9, strFileContent.Length - nEndIndex - 9);
                            strFileContent = strHeadPart + strJSContent + strEndPart;                         
                        }
                        else
                        {
                            strFileContent = strFileContent + strJSContent;
                        }
                    }
                }
            }

            string strfolderPath = HelpOriginPath.Replace(@"\", "/");
            string strFullName = null;
            // Absolute path of the page file: taken from the item's FilePath, or, when that is
            // null, from the database record found by GetFileInfoFromDB.
            if (item.FilePath != null)
            {
                strFullName = HelpOriginPath + "\\" +
                                item.FilePath.Replace("file:///" + HelpOriginPath + "\\", "");
            }
            else
            {
                if (strFileContent != null)
                {
                    TreeViewModel pFileInfo = GetFileInfoFromDB(item);
                    strFullName = HelpOriginPath + "\\" +
                                pFileInfo.FilePath.Replace("file:///" + HelpOriginPath + "\\", "");
                }
            }

            string strImageRelativePath = null;
            string strJSRelativePath = null;
            if (strFileContent != null)
            {
                // Derives three folders by trimming one path segment at a time: the page's own
                // folder for "./" links, its parent for "../" links and the grandparent for
                // "../../" links. Example: HelpOriginPath C:\H and page cmd\topics\x.htm give
                // C:/H/cmd/topics, C:/H/cmd and C:/H, so src="../../images becomes
                // src="C:/H/images. Paths starting with two backslashes keep their backslashes.
                int firstIndex = strFullName.LastIndexOf("\\");
                if (firstIndex != -1)
                {
                    string strSubItem = strFullName.Substring(0, firstIndex);
                    if (strSubItem.StartsWith("\\\\"))
                    {
                        strJSRelativePath = strSubItem;
                    }
                    else
                    {
                        strJSRelativePath = strSubItem.Replace("\\", "/");
                    }

                    firstIndex = strSubItem.LastIndexOf("\\");
                    if (firstIndex != -1)
                    {
                        strSubItem = strSubItem.Substring(0, firstIndex);
                        if (strSubItem.StartsWith("\\\\"))
                        {
                            strImageRelativePath = strSubItem;
                        }
                        else
                        {
                            strImageRelativePath = strSubItem.Replace("\\", "/");
                        }

                        firstIndex = strSubItem.LastIndexOf("\\");
                        if (firstIndex != -1)
                        {
                            strSubItem = strSubItem.Substring(0, firstIndex);
                            if (!strSubItem.StartsWith("\\\\"))
                            {
                                strSubItem = strSubItem.Replace("\\", "/");
                            }

                            // Only these exact attribute prefixes are rewritten; any other
                            // relative link stays as written.
                            strFileContent = strFileContent.Replace("href=\"../../styles", "href=\"" + strSubItem + "/styles");
                            strFileContent = strFileContent.Replace("src=\"../../scripts", "src=\"" + strSubItem + "/scripts");
                            strFileContent = strFileContent.Replace("src=\"../../images", "src=\"" + strSubItem + "/images");
                        }

                        strFileContent = strFileContent.Replace("src=\"../icons", "src=\"" + strImageRelativePath + "/icons");
                        strFileContent = strFileContent.Replace("src=\"../pics", "src=\"" + strImageRelativePath + "/pics");
                        strFileContent = strFileContent.Replace("href=\"../pics", "href=\"" + strImageRelativePath + "/pics");
                        strFileContent = strFileContent.Replace("src=\"../buttons", "src=\"" + strImageRelativePath + "/buttons");
                        strFileContent = strFileContent.Replace("<param name=\"movie\" value=\"../Movies", "<param name=\"movie\" value=\"" + strImageRelativePath + "/Movies");

                    }

                    // Links into the page's own folder.
                    strFileContent = strFileContent.Replace("src=\"./", "src=\"" + strJSRelativePath + "/");
                }

            }

            return strFileContent;
        }


        /// <summary>
        /// Finds the page row in up to three tries, each run only when the previous one found
        /// nothing: by FilePath and KeyName, by FilePath alone, then by KeyName alone. When several
        /// rows match, the last one read wins. Errors show a message box and leave the result null.
        /// </summary>
        private string ReadHtml(TreeViewModel item)
        {
            string strFileContent = null;

            if (File.Exists(DatabaseName))
            {
                OleDbConnection nOleDbConnection = new OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + DatabaseName);
                nOleDbConnection.Open();
                OleDbCommand nOleDbCommand = nOleDbConnection.CreateCommand();
                try
                {
                    // Reduces a file URI to the relative form stored in the database; a path
                    // already relative is unchanged.
                    string strFilePath = item.FilePath.Replace("file:///" + HelpOriginPath + "\\", "");

                    nOleDbCommand.CommandText = "SELECT * FROM " + DataTableName + " Where [FilePath]=? AND [KeyName]=?";
                    nOleDbCommand.Parameters.AddWithValue("@FilePath", strFilePath);
                    // A null KeyName is sent as an empty string.
                    nOleDbCommand.Parameters.AddWithValue("@KeyName", item.KeyName ?? "");

                    OleDbDataReader nOleDbDataReader1 = nOleDbCommand.ExecuteReader(CommandBehavior.Default);

                    while (nOleDbDataReader1.Read())
                    {
                        strFileContent = nOleDbDataReader1["Html"].ToString();
                    }

                    nOleDbDataReader1.Close();

                    if (strFileContent == null)
                    {
                        nOleDbCommand.CommandText = "SELECT * FROM " + DataTableName + " Where [FilePath]=?";
                        nOleDbCommand.Parameters.Clear();
                        nOleDbCommand.Parameters.AddWithValue("@FilePath", strFilePath);

                        OleDbDataReader nOleDbDataReader = nOleDbCommand.ExecuteReader(CommandBehavior.Default);

                        while (nOleDbDataReader.Read())
                        {
                            strFileContent = nOleDbDataReader["Html"].ToString();
                        }
                        nOleDbDataReader.Close();
                    }

                    if (strFileContent == null)
                    {
                        nOleDbCommand.CommandText = "SELECT * FROM " + DataTableName + " Where [KeyName]=?";
                        nOleDbCommand.Parameters.Clear();
                        nOleDbCommand.Parameters.AddWithValue("@KeyName", item.KeyName ?? "");

                        // CloseConnection closes the connection when this reader closes; the
                        // finally block closes it on every path anyway.
                        OleDbDataReader nOleDbDataReader = nOleDbCommand.ExecuteReader(CommandBehavior.CloseConnection);

                        while (nOleDbDataReader.Read())
                        {
                            strFileContent = nOleDbDataReader["Html"].ToString();
                        }
                        nOleDbDataReader.Close();
                    }
                }
                catch (Exception ex)
                {
                    System.Windows.Forms.MessageBox.Show(ex.Message);
                }
                finally
                {
                    nOleDbConnection.Close();
                }
            }
            return strFileContent;
        }
       
        /// <summary>
        /// The default mode loads every script row (Body "js") into jsFiles. With readbyOrder true
        /// it keeps the cached names and reloads each one's content by FileName, leaving the
        /// content as it was when no row matches. Exceptions are caught and ignored, keeping
        /// whatever was loaded so far.
        /// </summary>
        private void ReadJS(bool readbyOrder=false)
        {
            if (File.Exists(DatabaseName))
            {
                OleDbConnection nOleDbConnection = new OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + DatabaseName);
                nOleDbConnection.Open();
                OleDbCommand nOleDbCommand = nOleDbConnection.CreateCommand();

                try
                {
                    if (!readbyOrder)
                    {
                        nOleDbCommand.CommandText = "SELECT * FROM " + DataTableName + " Where [Body]='js'";

                        OleDbDataReader nOleDbDataReader = nOleDbCommand.ExecuteReader(System.Data.CommandBehavior.Default);

                        while (nOleDbDataReader.Read())
                        {
                            OneFileContent item = new OneFileContent();
                            item.strFileContent = nOleDbDataReader["Html"].ToString();
                            item.strFileName = nOleDbDataReader["FileName"].ToString();
                            jsFiles.Add(item);
                        }

                        nOleDbDataReader.Close();
                    }
                    else
                    {
                        for (int nNum=0; nNum<jsFiles.Count(); nNum++)
                        {
                            nOleDbCommand.CommandText = "SELECT * FROM " + DataTableName + " Where [FileName]=?";
                            nOleDbCommand.Parameters.Clear();
                            nOleDbCommand.Parameters.AddWithValue("@FileName", jsFiles[nNum].strFileName ?? "");

                            OleDbDataReader nOleDbDataReader = nOleDbCommand.ExecuteReader(System.Data.CommandBehavior.Default);

                            if (nOleDbDataReader.Read())
                            {
                                jsFiles[nNum].strFileContent = nOleDbDataReader["Html"].ToString();
                            }
                            nOleDbDataReader.Close();
                        }
                    }
                }
                catch (Exception ex)
                {
                }
                finally
                {
                    nOleDbConnection.Close();
                }
            }
        }

        /// <summary>
        /// Worker-thread search. A SQL LIKE on Body, with % on both sides, narrows the rows, and
        /// each candidate's HTML is parsed again with MSHTML to confirm the match. Changes to
        /// SearchList and the status properties go through Dispatcher.Invoke, which waits for the
        /// UI thread.
        /// </summary>
        private void SearchTextInAllFiles()
        {
            OleDbConnection nOleDbConnection = new OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + DatabaseName);
            nOleDbConnection.Open();
            OleDbCommand nOleDbCommand = nOleDbConnection.CreateCommand();

            root.HelpUI.Dispatcher.Invoke(DispatcherPriority.Normal,
                (ThreadStart)delegate()
                {
                    IsSearching = false;
                    SearchList.Clear();
                    ShowSearchResultCount = false;
                }
            );

            IsEnableSearchList = false;
            try
            {
                // Read once into a local for the query parameter.
                string strSearch = m_SearchText;
                nOleDbCommand.CommandText = "SELECT * FROM " + DataTableName + " Where [Body] like ? order by Title asc";
                nOleDbCommand.Parameters.AddWithValue("@Body", "%" + strSearch + "%");

                OleDbDataReader nOleDbDataReader = nOleDbCommand.ExecuteReader(CommandBehavior.CloseConnection);

                // A title counts only when the text has a non-letter on each side. Example: "line"
                // matches the title "Draw line tool" but not "Polyline", and not a title that is
                // exactly "line", since no character precedes it.
                string regex = String.Format(@"[^a-zA-Z]{0}[^a-zA-Z]", System.Text.RegularExpressions.Regex.Escape(m_SearchText));

                while (nOleDbDataReader.Read())
                {
                    string strHtmlContent = nOleDbDataReader["Html"].ToString();

                    IHTMLDocument2 dom = new HTMLDocumentClass();
                    dom.write(strHtmlContent);
                    IHTMLTxtRange htmlBodyTextRange = null;

                    htmlBodyTextRange = ((IHTMLBodyElement)dom.body).createTextRange();

                    var result1 = System.Text.RegularExpressions.Regex.Match(dom.title, regex);

                    // findText with count 1 searches forward through the body text; flag 2 asks
                    // MSHTML for whole-word matching.
                    if (htmlBodyTextRange.findText(m_SearchText, 1, 2)||result1.Success)
                    {
                        TreeViewModel oneItem = new TreeViewModel();

                        oneItem.FilePath = nOleDbDataReader["FilePath"].ToString();

                        // An empty Title falls back to FileName.
                        oneItem.Title = nOleDbDataReader["Title"].ToString() != "" ?
                            nOleDbDataReader["Title"].ToString() : nOleDbDataReader["FileName"].ToString();
                        oneItem.KeyName = nOleDbDataReader["KeyName"].ToString();
                        oneItem.FileName = nOleDbDataReader["FileName"].ToString();
                        oneItem.FilePath = nOleDbDataReader["FilePath"].ToString();
                        oneItem.ParentId = Convert.ToInt32(nOleDbDataReader["ParentID"].ToString());
                        oneItem.id = Convert.ToInt32(nOleDbDataReader["ID"].ToString());

                        root.HelpUI.Dispatcher.Invoke(DispatcherPriority.Normal,
                            (ThreadStart)delegate()
                            {
                                SearchList.Add(oneItem);
                            }
                        );

                    }

                }

                nOleDbDataReader.Close();
            }
            catch (Exception ex)
            {
                System.Windows.Forms.MessageBox.Show(ex.Message);
            }
            finally
            {
                nOleDbConnection.Close();
            }

            // Final state on the UI thread: the no-results message or the formatted result count,
            // with the search controls turned back on.
            root.HelpUI.Dispatcher.Invoke(DispatcherPriority.Normal,
            (ThreadStart)delegate()
            {

                if (SearchList.Count == 0)
                {
                    IsSearching = true;
                    SearchResultMessage = HelpSystemResourceUtil.GetString("IDS_SEARCH_NONE");
                }
                else
                {
                    IsSearching = false;
                }
                SearchResultCount = string.Format(HelpSystemResourceUtil.GetString("IDS_SEARCHRESULT_COUNT"), m_SearchList.Count());

                ShowSearchResultCount = true;

                IsSearchEnable = true;
                IsEnableSearchList = true;
                
            }
            );
        }

        /// <summary>
        /// Rebuilds FavoriteList from rows with IsFavorite true; the bool is concatenated into the
        /// SQL as True. Does nothing when the database file is missing. Items carry the database ID
        /// and relative FilePath that UpdateFavorite later matches on.
        /// </summary>
        public void SearchFavoriteList()
        {
            if (!File.Exists(DatabaseName))
                return;
            OleDbConnection nOleDbConnection = new OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + DatabaseName);
            nOleDbConnection.Open();
            OleDbCommand nOleDbCommand = nOleDbConnection.CreateCommand();

            FavoriteList.Clear();
            try
            {
                nOleDbCommand.CommandText = "SELECT * FROM " + DataTableName + " Where [IsFavorite]=" + true;

                OleDbDataReader nOleDbDataReader = nOleDbCommand.ExecuteReader(CommandBehavior.CloseConnection);

                while (nOleDbDataReader.Read())
                {
                    TreeViewModel oneItem = new TreeViewModel();

                    oneItem.FilePath = nOleDbDataReader["FilePath"].ToString();
                    oneItem.FileName = nOleDbDataReader["FileName"].ToString();
                    oneItem.Title = nOleDbDataReader["Title"].ToString() != "" ?
                            nOleDbDataReader["Title"].ToString() : nOleDbDataReader["FileName"].ToString();
                    oneItem.KeyName = nOleDbDataReader["KeyName"].ToString();
                    oneItem.ParentId = Convert.ToInt32(nOleDbDataReader["ParentID"].ToString());
                    oneItem.id = Convert.ToInt32(nOleDbDataReader["ID"].ToString());

                    FavoriteList.Add(oneItem);
                }

                nOleDbDataReader.Close();
            }
            catch (Exception ex)
            {
                System.Windows.Forms.MessageBox.Show(ex.Message);
            }
            finally
            {
                nOleDbConnection.Close();
            }
        }

        /// <summary>
        /// Saves favorites by clearing every IsFavorite flag, then setting it for each listed item.
        /// A row is marked only when both its FilePath and its ID match the item.
        /// </summary>
        private void UpdateFavorite()
        {
            try
            {
                OleDbConnection nOleDbConnection = new OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + DatabaseName);
                nOleDbConnection.Open();
                OleDbCommand nOleDbCommand = nOleDbConnection.CreateCommand();

                nOleDbCommand.CommandText = "UPDATE " + DataTableName + " Set IsFavorite=" + false +
                        " Where [IsFavorite]=" + true;
                nOleDbCommand.ExecuteNonQuery();

                foreach (TreeViewModel nItem in FavoriteList)
                {
                    // Favorites may hold a file URI or the stored relative form; both reduce to
                    // the relative form here.
                    string strFilePath = nItem.FilePath.Replace("file:///" + HelpOriginPath + "\\", "");

                    nOleDbCommand.CommandText = "UPDATE " + DataTableName + " Set IsFavorite=" + true +
                         " Where FilePath=? AND [ID]=?";
                    nOleDbCommand.Parameters.Clear();
                    nOleDbCommand.Parameters.AddWithValue("@FilePath", strFilePath);
                    nOleDbCommand.Parameters.AddWithValue("@ID", nItem.id);
                    nOleDbCommand.ExecuteNonQuery();
                }

                nOleDbConnection.Close();
            }
            catch (Exception ex)
            {
                System.Windows.Forms.MessageBox.Show(ex.Message);
            }
        }

        /// <summary>
        /// Removes every row with the given relative FilePath; null is sent as an empty string.
        /// </summary>
        private void DeleteData(string filepath)
        {
            OleDbConnection nOleDbConnection = new OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + DatabaseName);
            nOleDbConnection.Open();
            OleDbCommand nOleDbCommand = nOleDbConnection.CreateCommand();

            nOleDbCommand.CommandText = "DELETE FROM " + DataTableName + " Where [FilePath]=?";
            nOleDbCommand.Parameters.AddWithValue("@FilePath", filepath ?? "");
            nOleDbCommand.ExecuteNonQuery();

            nOleDbConnection.Close();
        }

        /// <summary>
        /// Looks up the row with Item's FilePath and returns a new item filled from it, leaving the
        /// passed item unchanged. With no match only FilePath is set; with several matches the last
        /// row read wins.
        /// </summary>
        public TreeViewModel GetFileInfoFromDB(TreeViewModel Item)
        {
            OleDbConnection nOleDbConnection = new OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + DatabaseName);
            nOleDbConnection.Open();
            OleDbCommand nOleDbCommand = nOleDbConnection.CreateCommand();

            TreeViewModel pFileInfo1 = new TreeViewModel();
            pFileInfo1.FilePath = Item.FilePath;

            try
            {
                string strFilePath = Item.FilePath.Replace("file:///" + HelpOriginPath + "\\", "");

                nOleDbCommand.CommandText = "SELECT * FROM " + DataTableName + " Where [FilePath]=?";
                nOleDbCommand.Parameters.AddWithValue("@FilePath", strFilePath);

                OleDbDataReader nOleDbDataReader = nOleDbCommand.ExecuteReader(CommandBehavior.CloseConnection);

                while (nOleDbDataReader.Read())
                {
                    pFileInfo1.Title = nOleDbDataReader["Title"].ToString() != "" ? nOleDbDataReader["Title"].ToString() : nOleDbDataReader["FileName"].ToString();
                    pFileInfo1.KeyName = nOleDbDataReader["KeyName"].ToString();
                    pFileInfo1.FileName = nOleDbDataReader["FileName"].ToString();
                    pFileInfo1.FilePath = nOleDbDataReader["FilePath"].ToString();
                    pFileInfo1.ParentId = Convert.ToInt32(nOleDbDataReader["ParentID"].ToString());
                    pFileInfo1.id = Convert.ToInt32(nOleDbDataReader["ID"].ToString());
                }

                nOleDbDataReader.Close();
            }
            catch (Exception ex)
            {
                System.Windows.Forms.MessageBox.Show(ex.Message);
            }
            finally
            {
                nOleDbConnection.Close();
            }
            return pFileInfo1;
        }

        /// <summary>
        /// Loads every non-script row into AllFileList, appending to whatever the list already
        /// holds. Title falls back to FileName, and an empty SubTitle becomes a null Position.
        /// </summary>
        private void GetFileListFromDB()
        {
            OleDbConnection nOleDbConnection = new OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + DatabaseName);
            nOleDbConnection.Open();
            OleDbCommand nOleDbCommand = nOleDbConnection.CreateCommand();
            try
            {
                m_SearchText = m_SearchText.Replace("'", "''");
                // 65535 is the ParentID that AddData gives script rows, so this leaves them out.
                nOleDbCommand.CommandText = "SELECT * FROM " + DataTableName + " Where [ParentID]<>"+65535;

                OleDbDataReader nOleDbDataReader = nOleDbCommand.ExecuteReader(CommandBehavior.CloseConnection);

                while (nOleDbDataReader.Read())
                {
                    TreeViewModel pFileInfo1 = new TreeViewModel();

                    pFileInfo1.Title = nOleDbDataReader["Title"].ToString() != "" ? nOleDbDataReader["Title"].ToString() : nOleDbDataReader["FileName"].ToString();
                    pFileInfo1.KeyName = nOleDbDataReader["KeyName"].ToString();
                    pFileInfo1.FileName = nOleDbDataReader["FileName"].ToString();
                    pFileInfo1.FilePath = nOleDbDataReader["FilePath"].ToString();
                    pFileInfo1.ParentId = Convert.ToInt32(nOleDbDataReader["ParentID"].ToString());
                    pFileInfo1.id = Convert.ToInt32(nOleDbDataReader["ID"].ToString());
                    pFileInfo1.Category = (Categories)Convert.ToInt32(nOleDbDataReader["Category"].ToString());
                    pFileInfo1.Position = nOleDbDataReader["SubTitle"].ToString()!=""? nOleDbDataReader["SubTitle"].ToString():null;

                    AllFileList.Add(pFileInfo1);
                }

                nOleDbDataReader.Close();
            }
            catch (Exception ex)
            {
                System.Windows.Forms.MessageBox.Show(ex.Message);
            }
            finally
            {
                nOleDbConnection.Close();
            }
        }

        #endregion
    }
}
