/*
 * Main window of a help viewer. It localizes its captions, applies optional branding from an INI
 * file, and hooks window messages to provide edge resizing and to come forward when another launch
 * signals it. Selections from the content tree, index list, favorites and result lists all end in
 * ShowHtmContent. That method loads the HTML through the view model into the embedded WinForms
 * WebBrowser and records history. Links clicked inside a page are caught in the Navigating
 * handler, matched to a file entry and sent back down the same path. The CurrentSelectItem
 * dependency property is set alongside the view model's own selection, and its change callback
 * expands the content tree to the selected entry.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Collections.ObjectModel;
using System.Windows.Interop;
using System.Windows.Media.Imaging;
using System.IO;
using mshtml;//引用
using System.Reflection;//
using System.Linq;
using System.Windows.Threading;
using System.Windows.Media;
using System.Windows.Input;
using System.Drawing;
using System.Runtime.InteropServices;//
using System.Text;//
using System.Threading;
using System.Windows.Documents;
using System.Drawing.Printing;

namespace HelpSystem
{
    /// <summary>
    /// MainWindow.xaml 的交互逻辑
    /// </summary>
    public partial class MainWindow : Window
    {
        /// <summary>
        /// Id that marks an index entry standing for several files with the same FileName. Such an
        /// entry opens a chooser menu instead of showing a page.
        /// </summary>
        private const int DummyID = 100000;
        /// <summary>
        /// Topic requested at start or by a later launch. It is set before the view model's
        /// ExpandToTopic is called.
        /// </summary>
        public string strTopic = null;
        //关键字绑定
        public static readonly DependencyProperty CurrentSelectItemProperty =
            DependencyProperty.Register("CurrentSelectItem", typeof(TreeViewModel), typeof(MainWindow),
                new PropertyMetadata(OnCurrentSelectItemChanged));
        /// <summary>
        /// Handlers set this together with the view model's CurrentSelectItem. Setting it runs
        /// OnCurrentSelectItemChanged, which syncs the content tree.
        /// </summary>
        public TreeViewModel CurrentSelectItem
        {
            get { return (TreeViewModel)GetValue(CurrentSelectItemProperty); }
            set { SetValue(CurrentSelectItemProperty, value); }
        }
        //外观配置文件名
        private const string strOemFileName = "ZwHelp.ini";
        /// <summary>
        /// Backing list for the chooser menu built by showMenu. It is cleared and refilled each
        /// time the menu opens.
        /// </summary>
        private List<MenuItemModel> MenuList = new List<MenuItemModel>();
        /// <summary>
        /// Win32 hit-test codes returned from WndProc for WM_NCHITTEST, so that Windows treats the
        /// pointer as being over a border or corner.
        /// </summary>
        public enum HitTest
        {
            HTERROR = -2,//在窗口边框外或者是窗体内屏幕外，自由表达
            HTTRANSPARENT = -1,//被回蔽的窗口，自用表达
            HTNOWHERE = 0,//在没有边框的边界上，自用表达
            HTCLIENT = 1,//在客户区中，自用表达
            HTCAPTION = 2,//标题，自用表达
            HTSYSMENU = 3,//窗口菜单，自用表达
            HTGROWBOX = 4,
            HTSIZE = HTGROWBOX,
            HTMENU = 5,
            HTHSCROLL = 6,
            HTVSCROLL = 7,
            HTMINBUTTON = 8,
            HTMAXBUTTON = 9,
            HTLEFT = 10,//左边框，自用表达
            HTRIGHT = 11,//右边框，自用表达
            HTTOP = 12,//顶部边框，自用表达
            HTTOPLEFT = 13,//左上方边框，自用表达
            HTTOPRIGHT = 14,//右上边框，自用表达
            HTBOTTOM = 15,//底部边框，自用表达
            HTBOTTOMLEFT = 16,//左下边框，自用表达
            HTBOTTOMRIGHT = 17,//右下边框，自用表达
            HTBORDER = 18,
            HTREDUCE = HTMINBUTTON,
            HTZOOM = HTMAXBUTTON,
            HTSIZEFIRST = HTLEFT,
            HTSIZELAST = HTBOTTOMRIGHT,
            HTOBJECT = 19,
            HTCLOSE = 20,
            HTHELP = 21
        }
        //窗口边框宽
        private readonly int agWidth = 8;
        //窗口拖动边框
        private readonly int bThickness = 4;
        //用户查找窗口边框
        private const int WM_NCHITTEST = 0x0084;
        /// <summary>
        /// Declared alongside WM_NCHITTEST, but WndProc's switch only tests WM_NCHITTEST and the
        /// single-instance message.
        /// </summary>
        private const int WM_KEYDOWN = 0x0100;
        //屏幕缩放倍率
        private double douScreenScaleX = 0;
        /// <summary>
        /// Both scales are recomputed on every message as physical pixels divided by WPF units. For
        /// example, a 2880-pixel screen reported as 1920 units gives 1.5.
        /// </summary>
        private double douScreenScaleY = 0;
        //鼠标点
        private System.Windows.Point mousePoint;
        //初始化WebBrowser期间不处理页面跳转
        private bool bInitWebBrowser = true;
        private ViewModel _viewModel;
        /// <summary>
        /// Fragment of the last link followed, with %20 turned into spaces. OnDocumentComplete uses
        /// it to jump to the anchor once the new page has loaded, then clears it.
        /// </summary>
        private string strFragment;
        public MainWindow()
        {
            InitializeComponent();
            InitWindow();
        }
        /// <summary>
        /// Same as the default constructor, but stores the topic before InitWindow creates the view
        /// model, so the topic is already in place when the view model is built.
        /// </summary>
        public MainWindow(string strTopic)
        {
            InitializeComponent();
            this.strTopic = strTopic;
            InitWindow();
        }
        /// <summary>
        /// 初始化窗口
        /// </summary>
        private void InitWindow()
        {
            // The view model receives the window itself and becomes the data context for the XAML
            // bindings.
            _viewModel = new ViewModel(this);
            this.DataContext = _viewModel;
            // AddHandler with handledEventsToo set to true makes these handlers run even when the
            // list has already marked the mouse-down as handled.
            this.HelpIndexList.AddHandler(Control.MouseLeftButtonDownEvent, new MouseButtonEventHandler(OnIndexList_LeftClick), true);
            this.HelpFavorList.AddHandler(Control.MouseLeftButtonDownEvent, new MouseButtonEventHandler(OnLeftClickList), true);
            this.ResultList.AddHandler(Control.MouseLeftButtonDownEvent, new MouseButtonEventHandler(OnLeftClickList), true);
            this.htmContent.ScriptErrorsSuppressed = true;
            this.htmContent.PreviewKeyDown += new System.Windows.Forms.PreviewKeyDownEventHandler(this.htmContent_PreviewKeyDown);
            // The flag brackets the zoom setup so that any navigation it causes is ignored, and it
            // is cleared right afterwards.
            bInitWebBrowser = true;
            WebBrowserZoomInvoker.AddZoomInvoker(this.htmContent);//添加Ctr+鼠标滚轮放大和缩小htm文件的响应函数
            bInitWebBrowser = false;
            this.Title = HelpSystemResourceUtil.GetString("IDS_ZWCADHELP_TITLE");
            this.ProductName.Text = HelpSystemResourceUtil.GetString("IDS_ZWCAD_BANNER");
            this.HomeButton.ToolTip = HelpSystemResourceUtil.GetString("IDS_HOME");
            this.BackButton.ToolTip = HelpSystemResourceUtil.GetString("IDS_BACK");
            this.ForwordButton.ToolTip = HelpSystemResourceUtil.GetString("IDS_FORWARD");
            this.AddFavoriteButton.ToolTip = HelpSystemResourceUtil.GetString("IDS_FAVORITE");
            this.PrintButton.ToolTip = HelpSystemResourceUtil.GetString("IDS_PRINT");
            this.ContentPanel.Header = HelpSystemResourceUtil.GetString("IDS_CONTENT");
            this.IndexPanel.Header = HelpSystemResourceUtil.GetString("IDS_INDEX");
            this.FavoritePanel.Header = HelpSystemResourceUtil.GetString("IDS_FAVORITE");
            this.ResultPanel.Header = HelpSystemResourceUtil.GetString("IDS_RESULT");
            this.CopyRight.Text = HelpSystemResourceUtil.GetString("IDS_ZWCAD_COPTRIGHT");
            this.MenuItemAddToFavorite.Header = HelpSystemResourceUtil.GetString("IDS_ADD_FAVORITE");
            this.MenuItemDelete.Header = HelpSystemResourceUtil.GetString("IDS_DELETE");
            // Runs last, so values from the INI file override the localized resource strings set
            // above.
            this.OemProductSet();
        }
        /// <summary>
        /// 隐藏窗口的关闭和最大化
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            // The handle exists once the window has loaded. The new style is the current style
            // with three bits cleared and every other bit kept.
            IntPtr hwnd = new WindowInteropHelper(this).Handle;
            int preStyle = NativeMethods.GetWindowLong(hwnd, NativeMethods.GWL_STYLE);
            NativeMethods.SetWindowLong(hwnd, NativeMethods.GWL_STYLE, preStyle & (~0x800000) & (~0xC0000) & (~0x40000));
        }
        protected override void OnSourceInitialized(EventArgs e)
        {
            base.OnSourceInitialized(e);
            // The HwndSource is available from SourceInitialized onward, which is why the hook is
            // added here and not in the constructor.
            HwndSource hw = PresentationSource.FromVisual(this) as HwndSource;
            if (hw != null)
            {
                hw.AddHook(WndProc);
            }
        }
        protected virtual IntPtr WndProc(IntPtr hwnd, int msg, IntPtr wParam, IntPtr lParam, ref Boolean handled)
        {
            //获取屏幕宽，高
            douScreenScaleX = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width /
                              System.Windows.SystemParameters.PrimaryScreenWidth;
            // The scale is taken from the primary screen only, while the working-area test below
            // uses the screen that holds this window.
            douScreenScaleY = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height /
                              System.Windows.SystemParameters.PrimaryScreenHeight;
            //获取窗口所在的显示器
            System.Windows.Forms.Screen screen = System.Windows.Forms.Screen.FromHandle(hwnd);
            switch (msg)
            {
                case WM_NCHITTEST:
                    {
                        // Dividing the physical cursor position by the scale puts it in the same
                        // units as Left and Top. For example, cursor X of 1500 at scale 1.5
                        // becomes 1000.
                        mousePoint.X = System.Windows.Forms.Cursor.Position.X / douScreenScaleX;
                        mousePoint.Y = System.Windows.Forms.Cursor.Position.Y / douScreenScaleY;
                        // When the window fills the working area in both height and width, default
                        // processing is used and no resize region is reported.
                        if (this.Height >= screen.WorkingArea.Height)
                        {
                            if (this.Width >= screen.WorkingArea.Width)
                            {
                                handled = false;
                                return IntPtr.Zero;
                            }
                        }
                        //左上方
                        if ((mousePoint.Y - this.Top) <= agWidth &&
                            (mousePoint.X - this.Left) <= agWidth)
                        {
                            handled = false;
                            return IntPtr.Zero;
                        }
                        //左下方
                        if (((this.ActualHeight + this.Top) - mousePoint.Y) <= agWidth &&
                            (mousePoint.X - this.Left) <= agWidth)
                        {
                            handled = true;
                            return new IntPtr((int)HitTest.HTBOTTOMLEFT);
                        }
                        //右上方
                        if ((mousePoint.Y - this.Top) <= agWidth &&
                            ((this.ActualWidth + this.Left) - mousePoint.X) <= agWidth)
                        {
                            handled = false;
                            return IntPtr.Zero;
                        }
                        //右下方
                        if (((this.ActualWidth + this.Left) - mousePoint.X) <= agWidth &&
                           ((this.ActualHeight + this.Top) - mousePoint.Y) <= agWidth)
                        {
                            handled = true;
                            return new IntPtr((int)HitTest.HTBOTTOMRIGHT);
                        }
                        //窗口左方拖动区域
                        if ((mousePoint.X - this.Left) <= bThickness)
                        {
                            handled = true;
                            return new IntPtr((int)HitTest.HTLEFT);
                        }
                        //窗口右方拖动区域
                        if (((this.ActualWidth + this.Left) - mousePoint.X) <= bThickness)
                        {
                            handled = true;
                            return new IntPtr((int)HitTest.HTRIGHT);
                        }
                        //窗口上拖动区域
                        if ((mousePoint.Y - this.Top) <= bThickness)
                        {
                            // Here handled stays false, so the hook's return value is not used and
                            // default processing decides the result.
                            handled = false;
                            return new IntPtr((int)HitTest.HTTOP);
                        }
                        //窗口下拖动区域
                        if (((this.ActualHeight + this.Top) - mousePoint.Y) <= bThickness)
                        {
                            handled = true;
                            return new IntPtr((int)HitTest.HTBOTTOM);
                        }
                        // Everything else is left to default processing.
                        handled = false;
                        return IntPtr.Zero;
                    }
            }
            // Message posted by a second launch. The topic it wants is passed through a temp file,
            // read here, and then the existing window is restored if minimized and activated.
            if (msg == OneInstance.WmShowfirstinstance)
            {
                //避免重复打开多个帮助系统，通过config重定向到temp下的txt文件
                RedirectTreeTopic();
                if (this.HelpUI.WindowState == WindowState.Minimized)
                {
                    this.HelpUI.WindowState = WindowState.Normal;
                }
                this.HelpUI.Activate();
                handled = true;
                return IntPtr.Zero;
            }
            //暂时不对其余窗口消息做处理
            return IntPtr.Zero;
        }
        /// <summary>
        /// 接受OEM产品设置
        /// </summary>
        private void OemProductSet()
        {
            // Path is StartupPath\<culture>\ZwHelp.ini. Without that file nothing changes.
            string strConfigureIniFile = System.Windows.Forms.Application.StartupPath + "\\" + App.m_Culture + "\\" + strOemFileName;
            if (File.Exists(strConfigureIniFile))
            {
                // The same 1024-character buffer is reused for every key. A return value above
                // zero means the key was found with a non-empty value, because the default is
                // empty.
                StringBuilder strBuilder = new StringBuilder(1024);
                string strTitle;
                if (NativeMethods.GetPrivateProfileString("Product", "ProductTitle", "", strBuilder, 1024, strConfigureIniFile) > 0)
                {
                    strTitle = strBuilder.ToString();
                    // A value of NULL, in any case, blanks a text instead of setting it.
                    if (string.Compare(strTitle, "NULL", StringComparison.OrdinalIgnoreCase) != 0)
                    {
                        this.HelpUI.Title = strTitle;
                    }
                    else
                    {
                        this.ProductName.Text = "";
                    }
                }
                if (NativeMethods.GetPrivateProfileString("Product", "ProductName", "", strBuilder, 1024, strConfigureIniFile) > 0)
                {
                    strTitle = strBuilder.ToString();
                    if (string.Compare(strTitle, "NULL", StringComparison.OrdinalIgnoreCase) != 0)
                    {
                        this.ProductName.Text = strTitle;
                    }
                    else
                    {
                        this.ProductName.Text = "";
                    }
                }
                strTitle = null;
                if (NativeMethods.GetPrivateProfileString("Product", "CopyRight", "", strBuilder, 1024, strConfigureIniFile) > 0)
                {
                    strTitle = strBuilder.ToString();
                    if (string.Compare(strTitle, "NULL", StringComparison.OrdinalIgnoreCase) != 0)
                    {
                        this.CopyRight.Text = strTitle;
                    }
                    else
                    {
                        this.CopyRight.Text = "";
                    }
                }
                if (NativeMethods.GetPrivateProfileString("Images", "TitleLogo", "", strBuilder, 1024, strConfigureIniFile) > 0)
                {
                    strTitle = strBuilder.ToString();
                    // The logo name is resolved in the same culture folder as the INI file, and it
                    // is loaded only if that file exists.
                    string strImagePath = System.Windows.Forms.Application.StartupPath + "\\" + App.m_Culture + "\\" + strTitle;
                    if (File.Exists(strImagePath))
                    {
                        BitmapImage TitleImage = new BitmapImage(new Uri(strImagePath, UriKind.Absolute));
                        this.TitleLogo.Source = TitleImage;
                    }
                }
            }
        }
        /// <summary>
        /// 解析重定向的txt文件，如果topic有值则进行页面跳转
        /// </summary>
        private void RedirectTreeTopic()
        {
            // Argument file written in the TEMP folder by another launch. Lines have the form
            // key=value.
            String strFile = System.Environment.GetEnvironmentVariable("TEMP") + "\\" + "zwhelpargs.txt";
            if (File.Exists(strFile))
            {
                StreamReader reader = new StreamReader(strFile);
                string strLine;
                string strContent = null;
                while ((strLine = reader.ReadLine()) != null)
                {
                    // Only the first '=' splits a line. For example, "topic=a=b" gives key "topic"
                    // and value "a=b".
                    int index = strLine.IndexOf("=");
                    if (-1 != index)
                    {
                        strContent = strLine.Substring(0, index);
                        if (0 == String.Compare("topic", strContent, StringComparison.OrdinalIgnoreCase))
                        {
                            strTopic = strLine.Substring(index + 1, strLine.Length - index - 1);
                            // Called for each topic line found, so with several topic lines the
                            // last one is the one left in strTopic.
                            _viewModel.ExpandToTopic();
                        }
                    }
                }
                reader.Close();
                // Deleting the file after reading stops the next activation from replaying the
                // same topic.
                File.Delete(strFile);
            }
        }
        private void OnSearchTextChanged(object sender, TextChangedEventArgs e)
        {
            // Selects the first index entry whose FileName starts with the typed text, ignoring
            // case. Empty text matches the first entry.
            string strSearch = (sender as TextBox).Text;
            if (HelpIndexList.ItemsSource != null)
            {
                foreach (TreeViewModel item in HelpIndexList.ItemsSource)
                {
                    if (item.FileName.StartsWith(strSearch, StringComparison.OrdinalIgnoreCase))
                    {
                        HelpIndexList.SelectedItem = item;
                        (VisualTreeHelper.GetChild(VisualTreeHelper.GetChild(this.HelpIndexList, 0), 0) as ScrollViewer).ScrollToVerticalOffset(HelpIndexList.SelectedIndex);
                        break;
                    }
                }
            }
        }
        private System.Windows.Forms.ContextMenuStrip cmsPrint;
        private void OnClick_PrintButton(object sender, RoutedEventArgs e)
        {
            // The menu is rebuilt on every click and the previous one is disposed, so only one
            // strip exists at a time.
            cmsPrint?.Dispose();
            cmsPrint = new System.Windows.Forms.ContextMenuStrip();
            cmsPrint.Items.Add(HelpSystemResourceUtil.GetString("IDS_PRINT"), null, PrintMenuItem_Click);
            cmsPrint.Items.Add(HelpSystemResourceUtil.GetString("IDS_PRINT_PREVIEW"), null, PrintMenuItem_Click);
            Window parent = Window.GetWindow(PrintButton);
            System.Windows.Point transform = PrintButton.TransformToAncestor(parent).Transform(new System.Windows.Point(0, 0));
            System.Windows.Point point = HelpUI.PointToScreen(transform);
            // The button's origin is converted to screen coordinates, and the menu opens 32 pixels
            // below it.
            cmsPrint.Show((int)point.X, (int)point.Y + 32);
        }
        private void PrintMenuItem_Click(object sender, EventArgs e)
        {
            (sender as System.Windows.Forms.ToolStripMenuItem).Checked = true;
            System.Windows.Forms.ToolStripMenuItem tsItem = sender as System.Windows.Forms.ToolStripMenuItem;
            // The clicked item is identified by comparing its text with the two resource strings
            // it was created from.
            if (String.Compare((sender as System.Windows.Forms.ToolStripMenuItem).Text, HelpSystemResourceUtil.GetString("IDS_PRINT"), StringComparison.OrdinalIgnoreCase) == 0)
            {
                this.htmContent.ShowPrintDialog();
            }
            if (String.Compare(tsItem.Text, HelpSystemResourceUtil.GetString("IDS_PRINT_PREVIEW"), StringComparison.OrdinalIgnoreCase) == 0)
            {
                this.htmContent.ShowPrintPreviewDialog();
            }
        }
        /// <summary>
        /// 改变treeView选中项为第一个Item
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void OnClick_HomeButton(object sender, RoutedEventArgs e)
        {
            _viewModel.IsShowContent = true;
            // The container for the first root node exists only once the tree has generated it. If
            // it does not, nothing happens.
            TreeViewItem item = this.HelpFileTree.ItemContainerGenerator.ContainerFromIndex(0) as TreeViewItem;
            if (item != null)
            {
                item.IsSelected = true;
                item.IsExpanded = true;
                this.HelpFileTree.Focus();
                ShowHtmContent(this.HelpFileTree.SelectedItem as TreeViewModel);
            }
        }
        /// <summary>
        /// 根据选择项更新Html内容
        /// </summary>
        /// <param name="item"></param>
        public void ShowHtmContent(TreeViewModel item)
        {
            // Setting DocumentText makes the browser navigate to about:blank, which
            // htmContent_Navigating_1 skips. The item is then pushed onto the view model's
            // history.
            string strHtm = _viewModel.ReadHtmlFromDB(item);
            this.htmContent.DocumentText = strHtm;
            this.htmContent.Update();
            _viewModel.AddHistoryList(item);
        }
        /// <summary>
        /// 从Index查询的Item找到对应的Content树中的Item并展开目录树，展开目录树后，将焦点再放在当前IndexList中，如果从Content树中选择则不执行以下方法
        /// </summary>
        /// <param name="selectItem"></param>
        private void OnSelectIndexItem(TreeViewModel selectItem)
        {
            List<TreeViewModel> treeViewModelList = new List<TreeViewModel>();
            // A dummy entry collects every file with the same FileName and offers them in a menu.
            // The page is shown only after a menu choice is made.
            if (selectItem != null && selectItem.id == DummyID)
            {
                treeViewModelList = _viewModel.AllFileList.FindAll(FindItem => FindItem.FileName == selectItem.FileName);
                if (treeViewModelList != null)
                {
                    //加载HelpIndexList
                    showMenu(treeViewModelList);
                    return;
                }
            }
            string str = null;
            if (selectItem != null)
            {
                str = selectItem.FilePath;
            }
            // Entries without a FilePath are ignored, so nothing is shown for them.
            if (str != null)
            {
                _viewModel.CurrentSelectItem = selectItem;
                this.CurrentSelectItem = selectItem;
                ShowHtmContent(selectItem);
            }
        }
        private void showMenu(List<TreeViewModel> ShowList)
        {
            ContextMenu menu = new ContextMenu();
            this.HelpIndexList.ContextMenu = menu;
            MenuList.Clear();
            string str = null;
            // Each menu label is "title - - position". The title comes from the database when the
            // list entry has none.
            foreach (TreeViewModel item in ShowList)
            {
                MenuItemModel menuItem = new MenuItemModel();
                TreeViewModel targetItem = new TreeViewModel();
                if (item.Title == null)
                {
                    if (item.FilePath != null)
                    {
                        targetItem = _viewModel.GetFileInfoFromDB(item);
                        str = targetItem.Title;
                        menuItem.FilePath = targetItem.FilePath;
                    }
                }
                else
                {
                    str = item.Title;
                    menuItem.FilePath = item.FilePath;
                    targetItem = item;
                }
                TreeViewModel targetItem2 = new TreeViewModel();
                // Climbs ParentId links until it reaches an ancestor that has a Position, reaches
                // a root, or finds no match. For example, item to parent 5 (no Position) to parent
                // 2 with Position "Draw" gives "Line - - Draw".
                do
                {
                    targetItem2 = _viewModel.AllFileList.Find(pItem => pItem.id == targetItem.ParentId);
                    targetItem = targetItem2;
                } while (targetItem2 != null && targetItem2.Position == null && targetItem2.ParentId != 0);
                menuItem.FileDisplayName = str + " - - " + targetItem2?.Position;
                menuItem.Id = item.id;
                MenuList.Add(menuItem);
            }
            menu.ItemsSource = MenuList;
            menu.DisplayMemberPath = "FileDisplayName";
            // The menu is anchored below the selected index row.
            this.HelpIndexList.ContextMenu.PlacementTarget = (ListBoxItem)HelpIndexList.ItemContainerGenerator.ContainerFromIndex(HelpIndexList.SelectedIndex);
            this.HelpIndexList.ContextMenu.Placement = System.Windows.Controls.Primitives.PlacementMode.Bottom;
            this.HelpIndexList.ContextMenu.IsOpen = true;
            int menuCount = MenuList.Count;
            // Click handlers are attached after the menu is opened, with handledEventsToo set to
            // true.
            for (int count = 0; count < menuCount; count++)
            {
                (menu.ItemContainerGenerator.ContainerFromIndex(count) as MenuItem).AddHandler(MenuItem.ClickEvent, new RoutedEventHandler(this.MenuItem_Click), true);
            }
        }
        private void MenuItem_Click(object sender, RoutedEventArgs e)
        {
            MenuItem MenItem = sender as MenuItem;
            // With ItemsSource bound, each MenuItem's Header is its MenuItemModel, which carries
            // the file's id and path.
            MenuItemModel MenuItemModel = MenItem.Header as MenuItemModel;
            TreeViewModel Item = new TreeViewModel();
            Item = _viewModel.AllFileList.Find(pItem => pItem.id == MenuItemModel.Id);
            if (Item != null)
            {
                _viewModel.CurrentSelectItem = Item;
                this.CurrentSelectItem = Item;
            }
            if (MenuItemModel != null)
            {
                if (MenuItemModel.FilePath != null)
                {
                    ShowHtmContent(Item);
                }
            }
            this.HelpIndexList.ContextMenu.IsOpen = false;
        }
        /// <summary>
        /// 改变目录树中选择的Item后重新加载htmContent，并对当前选中的Item做判断，保证只有选中带url的结点时才更新htmContent
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void OnSelectTreeItemChanged(object sender, RoutedPropertyChangedEventArgs<object> e)
        {
            // Both selections are updated, so the dependency property callback runs. Because the
            // tree already has this item selected, the callback leaves the tree as it is.
            _viewModel.CurrentSelectItem = e.NewValue as TreeViewModel;
            this.CurrentSelectItem = e.NewValue as TreeViewModel;
            string strPath = (e.NewValue as TreeViewModel).FilePath; ;
            if (strPath != null)
            {
                // Folder nodes without a path keep the current page.
                if (strPath != "")
                {
                    ShowHtmContent(_viewModel.CurrentSelectItem);
                }
            }
        }
        //MouseLeftButtonDown-IndexList
        private void OnIndexList_LeftClick(object sender, MouseButtonEventArgs e)
        {
            TreeViewModel selectItem = (e.Source as ListBox).SelectedItem as TreeViewModel;
            if (selectItem != null)
            {
                OnSelectIndexItem(selectItem);
            }
        }
        private void SelectItemChanged(object sender, SelectionChangedEventArgs e)
        {
            // Lists with at most one item are skipped here. A single remaining item is handled by
            // OnLeftClickList, which acts only when the count is 1.
            if ((sender as ListBox).Items.Count <= 1)
            {
                return;
            }
            TreeViewModel item = (sender as ListBox).SelectedItem as TreeViewModel;
            try
            {
                if (item != null)
                {
                    if (item.FilePath != null)
                    {
                        ShowHtmContent(item);
                        _viewModel.CurrentSelectItem = item;
                        this.CurrentSelectItem = item;
                    }
                }
            }
            catch
            {
                throw;
            }
        }
        private void OnPressEnterKey(object sender, System.Windows.Input.KeyEventArgs e)
        {
            if (e.Key == System.Windows.Input.Key.Return)
            {
                _viewModel.SearchCommand.Execute(null);
            }
        }
        /// <summary>
        /// 解决左键Content在列表中选择Result选择无效的问题，解决Content中List中查询所没有的问题,解决从HelpIndex双击项链接Content焦点没有切换，解决IndexList中查找List没有该文件超链接的问题
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void OnIndexSelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            TreeViewModel selectItem = (sender as ListBox).SelectedItem as TreeViewModel;
            try
            {
                if (selectItem != null)
                {
                    List<TreeViewModel> treeViewModelList = new List<TreeViewModel>();
                    // An index entry is replaced by the first file entry with the same FileName.
                    // If there is no such entry, First throws, and the catch passes the exception
                    // on unchanged.
                    treeViewModelList = _viewModel.AllFileList.FindAll(FindItem => FindItem.FileName == selectItem.FileName);
                    if (treeViewModelList != null)
                    {
                        selectItem = treeViewModelList.First();
                    }
                }
                if (selectItem != null)
                {
                    if (selectItem.FilePath != null)
                    {
                        _viewModel.CurrentSelectItem = selectItem;
                        CurrentSelectItem = selectItem;
                        ShowHtmContent(selectItem);
                    }
                }
            }
            catch
            {
                throw;
            }
        }
        /// <summary>
        /// 处理快捷键Enter选中操作
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void OnIndexListPressKey(object sender, System.Windows.Input.KeyEventArgs e)
        {
            if (e.Key == Key.Return)
            {
                // Enter on the index list does the same as a left click, including the chooser
                // menu for dummy entries.
                OnSelectIndexItem(HelpIndexList.SelectedItem as TreeViewModel);
            }
        }
        /// <summary>
        /// 不执行ListBox的默认右键菜单，执行自定义的菜单。
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void HelpIndexList_Initialized(object sender, EventArgs e)
        {
            // Cleared at start, so the list has a context menu only while showMenu has set one.
            this.HelpIndexList.ContextMenu = null;
        }
        private void htmContent_Navigating_1(object sender, System.Windows.Forms.WebBrowserNavigatingEventArgs e)
        {
            // Navigation to about:blank comes from DocumentText loads and is ignored. Other URLs
            // are treated as link clicks and mapped to a help file.
            if (bInitWebBrowser)
                return;
            string strFileName = null;
            Uri uri = e.Url;
            string strUrl = uri.ToString();
            if (String.Compare(strUrl, "about:blank", StringComparison.OrdinalIgnoreCase) != 0)
            {
                strFileName = uri.LocalPath;
                if (strFileName == "" || String.Compare(strFileName, "blank", StringComparison.OrdinalIgnoreCase) == 0)
                {
                    return;
                }
                // A LocalPath starting with "blank" has those five characters removed. For
                // example, "blankline.htm" becomes "line.htm".
                if (strFileName.StartsWith("blank", StringComparison.OrdinalIgnoreCase) && String.Compare(strFileName, "blank", StringComparison.OrdinalIgnoreCase) != 0)
                {
                    strFileName = strFileName.Substring(5, strFileName.Length - 5);
                }
                strFragment = uri.Fragment.Replace("%20", " ");
                if (strFileName.IndexOf("/") == -1)
                {
                    string str = _viewModel.HistoryList[_viewModel.CurrentIndex].FilePath;
                    if (-1 != str.LastIndexOf(@"\"))
                    {
                        str = str.Substring(0, str.LastIndexOf(@"\"));
                        strFileName = str + "\\" + strFileName;
                        strFileName = strFileName.Replace(@"file:///" + _viewModel.HelpOriginPath + @"\", "");
                    }
                }
                strFileName = strFileName.Replace("/", "\\");
                // After slashes become backslashes, "..\" and ".\" are removed. For example,
                // "../edit/copy.htm" becomes "edit\copy.htm".
                strFileName = strFileName.Replace(@"..\", "");
                strFileName = strFileName.Replace(@".\", "");
                TreeViewModel item = new TreeViewModel();
                // The first file whose path contains the name, ignoring case, wins. If none
                // matches, no help entry is selected.
                item = _viewModel.AllFileList.Find(FindItem => FindItem.FilePath != null && FindItem.FilePath.ToLower().Contains(strFileName.ToLower()));
                if (item != null)
                {
                    _viewModel.CurrentSelectItem = item;
                    this.CurrentSelectItem = item;
                    ShowHtmContent(item);
                }
            }
        }
        private void htmContent_PreviewKeyDown(object sender, System.Windows.Forms.PreviewKeyDownEventArgs e)
        {
            // F5 turns the browser's own shortcuts off, and any other key turns them back on.
            if (e.KeyCode == System.Windows.Forms.Keys.F5)
            {
                htmContent.WebBrowserShortcutsEnabled = false;
            }
            else
            {
                htmContent.WebBrowserShortcutsEnabled = true;
            }
        }
        private void OnLeftClickList(object sender, MouseButtonEventArgs e)
        {
            TreeViewModel item = (sender as ListBox).SelectedItem as TreeViewModel;
            // Acts only for a one-item list, where clicking the item cannot change the selection
            // and so never reaches SelectItemChanged.
            if ((sender as ListBox).Items.Count == 1)
            {
                try
                {
                    if (item != null)
                    {
                        if (item.FilePath != null)
                        {
                            ShowHtmContent(item);
                            _viewModel.CurrentSelectItem = item;
                            this.CurrentSelectItem = item;
                        }
                    }
                }
                catch
                {
                    throw;
                }
            }
        }
        private void OnDocumentComplete(object sender, System.Windows.Forms.WebBrowserDocumentCompletedEventArgs e)
        {
            // Search highlighting is applied only while the Result tab is active and the search
            // box is not blank.
            if (this.ResultPanel.IsSelected)
            {
                if (this.SearchContent.Text.Trim() != "")
                {
                    string strSearch = this.SearchContent.Text.Trim();
                    string strSearchPre = "<span style='background-color:#0c7de1;color:white'>";
                    string strSearchAft = "</span>";
                    IHTMLDocument2 hd = (IHTMLDocument2)htmContent.Document.DomDocument;
                    IHTMLTxtRange range = null;
                    range = ((IHTMLBodyElement)hd.body).createTextRange();
                    // Each hit is wrapped in a coloured span. collapse(false) moves the range past
                    // the pasted text so the next search starts after it; without that the same
                    // hit would be found again. A hit whose paste fails is skipped.
                    while (range.findText(strSearch, 1, 2))
                    {
                        try
                        { range.pasteHTML(strSearchPre + range.text + strSearchAft); }
                        catch
                        { }
                        range.collapse(false);
                    }
                }
            }
            // Jumps to the stored fragment by clicking the anchor whose href is the current URL
            // plus that fragment. The fragment is then cleared so later loads do not jump.
            if (strFragment != "" && strFragment != null)
            {
                System.Windows.Forms.HtmlElementCollection fragments = this.htmContent.Document.GetElementsByTagName("a");
                foreach (System.Windows.Forms.HtmlElement fragment in fragments)
                {
                    if (fragment.GetAttribute("href") == this.htmContent.Url.OriginalString + strFragment)
                    {
                        fragment.InvokeMember("click");
                        strFragment = null;
                    }
                }
            }
        }
        /// <summary>
        /// 根据CurrentSelectViewModel来展开目录树更新目录树，使得当前选中项始终与当前显示的目录匹配
        /// </summary>
        /// <param name="obj"></param>
        /// <param name="args"></param>
        private static void OnCurrentSelectItemChanged(DependencyObject obj, DependencyPropertyChangedEventArgs args)
        {
            MainWindow mw = (MainWindow)obj;
            // Runs only while the tree is visible. When the tree is hidden,
            // HelpFileTree_VisibleChanged does the same work later.
            if (mw.HelpFileTree.IsVisible)
            {
                // Loaded priority lets layout finish first, so that the tree containers exist when
                // they are looked up.
                mw.HelpUI.Dispatcher.BeginInvoke(DispatcherPriority.Loaded, new ThreadStart(() =>
                  {
                      TreeViewModel targetItem = args.NewValue as TreeViewModel;
                      //TreeViewItem将tag绑定为TreeViewModel，控制展开目录树,ParentId=0为根节点
                      if (targetItem != null)
                      {
                          // If the tree already has this id selected, nothing is done.
                          if (targetItem.id != (mw.HelpFileTree.SelectedItem as TreeViewModel)?.id)
                          {
                              //遍历找到根结点
                              List<TreeViewModel> ParentList = new List<TreeViewModel>();
                              TreeViewModel tmpModel = targetItem;
                              TreeViewModel tempItem = mw._viewModel.AllFileList.Find(pItem => pItem.id == tmpModel.id);
                              ParentList.Add(tempItem);
                              // Builds the chain from the target up to its root. For example, id
                              // 30 with parent 12, whose ParentId is 0, gives the list [30, 12].
                              while (tmpModel.ParentId != 0)
                              {
                                  tempItem = mw._viewModel.AllFileList.Find(pItem => pItem.id == tmpModel.ParentId);
                                  ParentList.Add(tempItem);
                                  tmpModel = tempItem;
                              };
                              TreeViewItem item = mw.HelpFileTree.ItemContainerGenerator.ContainerFromIndex(0) as TreeViewItem;
                              if (ParentList.Count != 0)
                              {
                                  // Walks the chain from root to target. The root's container
                                  // comes from the tree and each child's from its parent's
                                  // container. Parents are expanded and laid out so their children
                                  // are generated; the last entry is selected.
                                  for (int i = ParentList.Count - 1; i >= 0; i--)
                                  {
                                      if (ParentList[i] != null)
                                      {
                                          if (ParentList[i].ParentId == 0)
                                          {
                                              item = mw.HelpFileTree.ItemContainerGenerator.ContainerFromItem(ParentList[i]) as TreeViewItem;
                                          }
                                          else if (item != null)
                                          {
                                              item = item.ItemContainerGenerator.ContainerFromItem(ParentList[i]) as TreeViewItem;
                                          }
                                      }
                                      if (item != null)
                                      {
                                          if (item.HasItems)
                                          {
                                              if (i != 0)
                                              {
                                                  item.IsExpanded = true;
                                                  item.BringIntoView();
                                                  item.UpdateLayout();
                                              }
                                              else
                                              {
                                                  item.IsSelected = true;
                                                  item.BringIntoView();
                                              }
                                          }
                                          else if (i == 0)
                                          {
                                              item.IsSelected = true;
                                              item.BringIntoView();
                                          }
                                      }
                                  }
                              }
                          }
                      }
                  }));
            }
        }
        /// <summary>
        /// 解决多次点击帮助系统，CurrentTreeItem会发生变化带来的问题
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void HelpFileTree_VisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            // Repeats the tree sync of OnCurrentSelectItemChanged when the tree becomes visible,
            // starting from this window's CurrentSelectItem.
            if ((sender as TreeView).IsVisible)
            {
                HelpUI.Dispatcher.BeginInvoke(DispatcherPriority.Loaded, new ThreadStart(() =>
                {
                    if ((_viewModel.CurrentSelectItem != null) && ((sender as TreeView).SelectedItem != null))
                    {
                        // Nothing changes when the tree's selection already has the same id.
                        if (this.CurrentSelectItem.id != ((sender as TreeView).SelectedItem as TreeViewModel).id)
                        {
                            List<TreeViewModel> ParentList = new List<TreeViewModel>();
                            TreeViewModel tmpModel = this.CurrentSelectItem;
                            TreeViewModel item = _viewModel.AllFileList.Find(pItem => pItem.id == tmpModel.id);
                            ParentList.Add(item);
                            while (tmpModel.ParentId != 0)
                            {
                                item = _viewModel.AllFileList.Find(pItem => pItem.id == tmpModel.ParentId);
                                ParentList.Add(item);
                                tmpModel = item;
                            };
                            TreeViewItem tmpItem = HelpFileTree.ItemContainerGenerator.ContainerFromIndex(0) as TreeViewItem;
                            if (ParentList.Count != 0)
                            {
                                // Same root-to-target walk as in OnCurrentSelectItemChanged.
                                // Intermediate nodes are expanded without scrolling, and only a
                                // leaf target is brought into view.
                                for (int i = ParentList.Count - 1; i >= 0; i--)
                                {
                                    if (ParentList[i] != null)
                                    {
                                        if (ParentList[i].ParentId == 0)
                                        {
                                            tmpItem = HelpFileTree.ItemContainerGenerator.ContainerFromItem(ParentList[i]) as TreeViewItem;
                                        }
                                        else if (tmpItem != null)
                                        {
                                            tmpItem = tmpItem.ItemContainerGenerator.ContainerFromItem(ParentList[i]) as TreeViewItem;
                                        }
                                    }
                                    if (tmpItem != null)
                                    {
                                        if (tmpItem.HasItems)
                                        {
                                            if (i != 0)
                                            {
                                                tmpItem.IsExpanded = true;
                                                tmpItem.UpdateLayout();
                                            }
                                            else
                                            {
                                                tmpItem.IsSelected = true;
                                            }
                                        }
                                        else if (i == 0)
                                        {
                                            tmpItem.IsSelected = true;
                                            tmpItem.BringIntoView();
                                        }
                                    }
                                }
                            }
                        }
                    }
                }));
            }
        }
        /// <summary>
        /// 从Content树中选中某Item跳到Index后自动查找目录树中第一个名称相同的项
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void OnHelpIndexList_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            ListBox listView = sender as ListBox;
            if (listView != null && listView.IsVisible)
            {
                HelpUI.Dispatcher.BeginInvoke(DispatcherPriority.Loaded, new ThreadStart(() =>
                {
                    // Works only when the list is fed a List of TreeViewModel. It selects the
                    // entry whose id matches the tree's selection and scrolls it to the top.
                    List<TreeViewModel> targetList = listView.ItemsSource as List<TreeViewModel>;
                    if (targetList != null)
                    {
                        TreeViewModel targetItem = targetList.Find(pItem => pItem.id == (HelpFileTree.SelectedItem as TreeViewModel)?.id);
                        if (targetItem != null)
                        {
                            listView.SelectedItem = targetItem;
                            listView.UpdateLayout();
                            (VisualTreeHelper.GetChild(VisualTreeHelper.GetChild(listView, 0), 0) as ScrollViewer).ScrollToVerticalOffset(listView.SelectedIndex);
                        }
                    }
                }
                ));
            }
        }
        /// <summary>
        /// 从搜索中选中某Item跳到Index或者result后自动查找目录树中第一个名称相同的项
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void OnListView_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            ListBox listView = sender as ListBox;
            if (listView != null && listView.IsVisible)
            {
                HelpUI.Dispatcher.BeginInvoke(DispatcherPriority.Loaded, new ThreadStart(() =>
                    {
                        // This list is fed an ObservableCollection, which is copied to a List so
                        // that Find can match the tree selection's id.
                        List<TreeViewModel> targetList = ((listView.ItemsSource as ObservableCollection<TreeViewModel>)?.ToList<TreeViewModel>());
                        if (targetList != null)
                        {
                            TreeViewModel targetItem = targetList.Find(pItem => pItem.id == (HelpFileTree.SelectedItem as TreeViewModel)?.id);
                            if (targetItem != null)
                            {
                                listView.SelectedItem = targetItem;
                                listView.UpdateLayout();
                                (VisualTreeHelper.GetChild(VisualTreeHelper.GetChild(listView, 0), 0) as ScrollViewer).ScrollToVerticalOffset(listView.SelectedIndex);
                            }
                        }
                    }));
            }
        }
    }
}
