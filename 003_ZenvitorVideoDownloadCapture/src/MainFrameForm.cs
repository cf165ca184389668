/*
 * Draws a custom title bar on top of FrameForm: it fills the header, then draws the icon, the
 * title text and a row of image buttons, and it passes clicks on to virtual handlers that
 * subclasses override. The button rectangles are worked out from right to left, each from the
 * rectangle of its nearest visible neighbour, so a hidden button (Rectangle.Empty) moves the ones
 * to its left. Every mouse event recomputes the hover and press flags, and each flag's setter
 * repaints only its own button. A DisableMaskForm owned by the window covers it while it is
 * deactivated and cannot take focus, and is hidden again on activation or when the window is
 * re-enabled. The window-moving region is rebuilt on every size change so it covers the header
 * minus the button strip.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;
using System.Windows.Forms;
using Zenvitor.CommUtilities;
using ZenvitorWinApi;

namespace Zenvitor.VideoDownloadCapture
{
    //自定义外观的面板
    public class MainFrameForm : FrameForm
    {
        #region 重写属性

        /// <summary>
        /// Returns a static brush shared by every instance; OnPaint fills the header strip with it.
        /// </summary>
        protected override Brush WinHeaderBrush
        {
            get { return winHeaderBrush; }
        }

        protected override Brush WinTitleBrush
        {
            get { return winTitleBrush; }
        }

        /// <summary>
        /// Picks the bold title font from AppSettings.Language; DrawTitle uses it for the product
        /// title and to measure characters for the spaced layout.
        /// </summary>
        protected override System.Drawing.Font TitleFont
        {
            get
            {
                string lang = AppSettings.Language;
                // Chinese and Japanese get a larger title font but a smaller company font (see
                // ZenvitorFont) than other languages.
                if (lang == "ChineseSimplified" || lang == "ChineseTraditional" || lang == "Japanese")
                {
                    return Fonts.Font15Bold;
                }
                else
                {
                    return Fonts.Font14Bold;
                }
            }
        }

        /// <summary>
        /// Font for the company-name line drawn by DrawTitle, chosen by the same three-language
        /// test as TitleFont.
        /// </summary>
        private Font ZenvitorFont
        {
            get
            {
                string lang = AppSettings.Language;
                if (lang == "ChineseSimplified" || lang == "ChineseTraditional" || lang == "Japanese")
                {
                    return Fonts.Font12;
                }
                else
                {
                    return Fonts.Font14;
                }
            }
        }

        /// <summary>
        /// Extra height in scaled vertical pixels (6 or 4 at 100% scale) added to the title
        /// rectangle in DrawTitle, so the taller fonts still fit above and below.
        /// </summary>
        private int TitleRectDiff
        {
            get
            {
                string lang = AppSettings.Language;
                if (lang == "ChineseSimplified" || lang == "ChineseTraditional" || lang == "Japanese")
                {
                    return DpiHelper.GetScaledValue(6, ScaleXY.Y);
                }
                else
                {
                    return DpiHelper.GetScaledValue(4, ScaleXY.Y);
                }
            }
        }

        /// <summary>
        /// Extra horizontal gap added to each title character; 0 makes DrawTitle draw the title in
        /// one call. It is nonzero only for ChineseSimplified and ChineseTraditional when App.IsSVR
        /// is false, so Japanese gets 0 here even though it shares the larger fonts.
        /// </summary>
        private int TitleTextSpacing
        {
            get
            {
                if (App.IsSVR)
                {
                    return 0;
                }

                var lang = AppSettings.Language;

                if (lang != "ChineseSimplified" && lang != "ChineseTraditional")
                {
                    return 0;
                }
                else
                {
                    return DpiHelper.GetScaledValue(2, ScaleXY.X);
                }
            }
        }

        /// <summary>
        /// Exposes the region where dragging moves the window; it stays null until
        /// UpdateWindowMovingRegion first runs on a size change.
        /// </summary>
        protected override Region WindowMovingRegion
        {
            get
            {
                return windowMovingRegion;
            }
        }

        #endregion


        /// <summary>
        /// When true, OnDeactivate may show the disable mask; the constructor sets it to true.
        /// </summary>
        public bool AutoDisableMask { get; set; }

        private Region windowMovingRegion;
        /// <summary>
        /// Only derived classes can set this; a change repaints just the account button area,
        /// inflated by 12 pixels on each side so the alert badge that DrawButtonAlert places past
        /// the button's right edge is repainted too.
        /// </summary>
        public bool ShowAccountAlert
        {
            get { return showAccountAlert; }
            protected set
            {
                if (showAccountAlert != value)
                {
                    showAccountAlert = value;
                    //应该保证只重绘右侧的部分
                    var btnAccountRect = GetAccountButtonRect();
                    btnAccountRect.Inflate(12, 12);
                    Invalidate(btnAccountRect);
                }
            }
        }
        private bool showAccountAlert;
        /// <summary>
        /// Every assignment, even of the same value, repaints the right half of the window's top 80
        /// pixels, where the message button and its count badge sit.
        /// </summary>
        public int NewMessageCount
        {
            get { return newMessageCount; }
            protected set
            {
                if (newMessageCount != value)
                {
                    newMessageCount = value;
                }
                Invalidate(new Rectangle(Width / 2, 0, Width/ 2, 80));
            }
        }
        private int newMessageCount;


        /// <summary>
        /// DrawButtons, GetAccountButtonRect and the store layout all read this, so changing it
        /// shifts the store button.
        /// </summary>
        public bool ShowAccountButton
        {
            get
            {
                return Account.UseAccount && !Program.StartedByUnlimited;
            }
        }

        /// <summary>
        /// Hides the store button once Account.IsActived is true or when AppSettings.PurchaseType
        /// is "3"; GetStoreButtonRect then returns Rectangle.Empty.
        /// </summary>
        public bool ShowStoreButton
        {
            get
            {
                return !Account.IsActived && AppSettings.PurchaseType != "3";
            }
        }

        /// <summary>
        /// Does nothing once the mask is null, disposing or disposed. Each call first matches the
        /// mask to the window's current Bounds, so the mask covers the window even after it has
        /// moved or resized.
        /// </summary>
        public void ShowDisableMask(bool show, Form subOwner = null)
        {
            if (disableMask != null && !disableMask.Disposing && !disableMask.IsDisposed)
            {
                disableMask.Bounds = Bounds;
                if (show)
                {
                    // Owning the mask from subOwner keeps it above that form rather than only
                    // above this window.
                    disableMask.Owner = subOwner != null ? subOwner : this;//如果subOwner不为空，就让子面板先遮罩
                    disableMask.Show();
                }
                else
                {
                    disableMask.Visible = false;
                }
            }
        }

        #region 初始化

        /// <summary>
        /// InitializeComponent runs before AutoDisableMask is set; the field initializers (scaled
        /// margins, the mask form) have already run at this point.
        /// </summary>
        public MainFrameForm()
        {
            InitializeComponent();
            AutoDisableMask = true;
        }
        #endregion

        /// <summary>
        /// Subscribed in OnShown; it turns composition on while the window is hidden and off while
        /// it is visible.
        /// </summary>
        void OnTransparentChanged(object sender, EventArgs e)
        {
            SetComposited(!Visible);
        }

        #region 窗口重写方法
        /// <summary>
        /// Passes the base creation parameters through unchanged.
        /// </summary>
        protected override CreateParams CreateParams
        {
            get
            {
                return base.CreateParams;
            }
        }

        /// <summary>
        /// The mask is given its owner at load time so it stays above this window; clearing the
        /// field on FormClosed makes the later null checks skip a closed mask.
        /// </summary>
        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);

            disableMask.Owner = this;
            disableMask.FormClosed += (s, a) =>
            {
                disableMask = null;
            };
        }

        /// <summary>
        /// Composition is switched off for the first show, and the visibility handler is attached
        /// only after that, so visibility changes before the first show leave composition alone.
        /// </summary>
        protected override void OnShown(EventArgs e)
        {
            base.OnShown(e);

            SetComposited(false);
            VisibleChanged += OnTransparentChanged;
        }

        /// <summary>
        /// Hides the mask together with the window so it is not left floating over a hidden window.
        /// </summary>
        protected override void OnVisibleChanged(EventArgs e)
        {
            base.OnVisibleChanged(e);
            if (!Visible && disableMask != null)
            {
                disableMask.Visible = false;
            }
        }

        /// <summary>
        /// A minimized window turns composition off; any other state forces a synchronous Refresh
        /// so the header and buttons repaint at the new size at once.
        /// </summary>
        protected override void OnResize(EventArgs e)
        {
            base.OnResize(e);
            if (WindowState == FormWindowState.Minimized)
            {
                SetComposited(false);
            }
            else
            {
                this.Refresh();
            }
        }

        /// <summary>
        /// The moving region depends on Width, so it is rebuilt on every size change.
        /// </summary>
        protected override void OnSizeChanged(EventArgs e)
        {
            base.OnSizeChanged(e);
            UpdateWindowMovingRegion();
        }

        /// <summary>
        /// CanFocus is false while the form is disabled, so the mask appears when a visible window
        /// loses activation in a disabled state, and only if AutoDisableMask is on.
        /// </summary>
        protected override void OnDeactivate(EventArgs e)
        {
            base.OnDeactivate(e);
            if (Visible && (!CanFocus && AutoDisableMask))
            {
                ShowDisableMask(true);
            }
        }

        /// <summary>
        /// Any activation hides the mask, whatever state the window was in.
        /// </summary>
        protected override void OnActivated(EventArgs e)
        {
            base.OnActivated(e);
            ShowDisableMask(false);
        }

        /// <summary>
        /// Re-enabling the window removes the mask without waiting for activation.
        /// </summary>
        protected override void OnEnabledChanged(EventArgs e)
        {
            base.OnEnabledChanged(e);
            if (Enabled && CanFocus)
            {
                ShowDisableMask(false);
            }
        }

        /// <summary>
        /// Drawing order matters because later calls paint over earlier ones: first the header fill
        /// across the full width and HEADER_HEIGHT, then the icon, the title and finally the
        /// buttons.
        /// </summary>
        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            e.Graphics.FillRectangle(WinHeaderBrush, 0, 0, Width, HEADER_HEIGHT);
            e.Graphics.DrawImage(DefaultIconImg, GetIconRect());
            DrawTitle(e.Graphics);
            DrawButtons(e.Graphics);
        }

        #endregion
        #region 鼠标点击、划过事件

        /// <summary>
        /// Every press and hover property below follows one pattern: the setter repaints only that
        /// button's rectangle, and only when the value changes, so mouse moves that leave the state
        /// the same cause no repaint.
        /// </summary>
        protected bool MouseDownBtnMenu
        {
            get { return mouseDownBtnMenu; }
            set
            {
                if (mouseDownBtnMenu != value)
                {
                    mouseDownBtnMenu = value;
                    Invalidate(GetMenuButtonRect());
                }
            }
        }

        protected bool MouseHoverBtnMenu
        {
            get { return mouseHoverBtnMenu; }
            set
            {
                if (mouseHoverBtnMenu != value)
                {
                    mouseHoverBtnMenu = value;
                    Invalidate(GetMenuButtonRect());
                }
            }
        }

        protected bool MouseDownBtnApps
        {
            get { return mouseDownBtnApps; }
            set
            {
                if (mouseDownBtnApps != value)
                {
                    mouseDownBtnApps = value;
                    Invalidate(GetAppsButtonRect());
                }
            }
        }

        protected bool MouseHoverBtnApps
        {
            get { return mouseHoverBtnApps; }
            set
            {
                if (mouseHoverBtnApps != value)
                {
                    mouseHoverBtnApps = value;
                    Invalidate(GetAppsButtonRect());
                }
            }
        }

        protected bool MouseDownBtnMessage
        {
            get { return mouseDownBtnMessage; }
            set
            {
                if (mouseDownBtnMessage != value)
                {
                    mouseDownBtnMessage = value;
                    Invalidate(GetMessageButtonRect());
                }
            }
        }

        protected bool MouseHoverBtnMessage
        {
            get { return mouseHoverBtnMessage; }
            set
            {
                if (mouseHoverBtnMessage != value)
                {
                    mouseHoverBtnMessage = value;
                    Invalidate(GetMessageButtonRect());
                }
            }
        }

        protected bool MouseDownBtnAccount
        {
            get { return mouseDownBtnAccount; }
            set
            {
                if (mouseDownBtnAccount != value)
                {
                    mouseDownBtnAccount = value;
                    Invalidate(GetAccountButtonRect());
                }
            }
        }

        /// <summary>
        /// The free-VIP flags repaint the combined image-and-text rectangle from
        /// GetFreeVipButtonRect.
        /// </summary>
        protected bool MouseHoverBtnFreeVip
        {
            get { return mouseHoverBtnFreeVip; }
            set
            {
                if (mouseHoverBtnFreeVip != value)
                {
                    mouseHoverBtnFreeVip = value;
                    Invalidate(GetFreeVipButtonRect());
                }
            }
        }

        protected bool MouseDownBtnFreeVip
        {
            get { return mouseDownBtnFreeVip; }
            set
            {
                if (mouseDownBtnFreeVip != value)
                {
                    mouseDownBtnFreeVip = value;
                    Invalidate(GetFreeVipButtonRect());
                }
            }
        }

        protected bool MouseHoverBtnAccount
        {
            get { return mouseHoverBtnAccount; }
            set
            {
                if (mouseHoverBtnAccount != value)
                {
                    mouseHoverBtnAccount = value;
                    Invalidate(GetAccountButtonRect());
                }
            }
        }

        protected bool MouseDownBtnStore
        {
            get { return mouseDownBtnStore; }
            set
            {
                if (mouseDownBtnStore != value)
                {
                    mouseDownBtnStore = value;
                    Invalidate(GetStoreButtonRect());
                }
            }
        }

        protected bool MouseHoverBtnStore
        {
            get { return mouseHoverBtnStore; }
            set
            {
                if (mouseHoverBtnStore != value)
                {
                    mouseHoverBtnStore = value;
                    Invalidate(GetStoreButtonRect());
                }
            }
        }

        //移动鼠标
        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);
            // The hover flags are set as a priority chain. A button counts as hovered only if no
            // button earlier in the chain is hovered: close, max and min from the base class, then
            // menu, apps, store, message, account and free VIP. Each line reads the values the
            // lines above have just set, so reordering them changes which overlapping rectangle
            // wins.
            MouseHoverBtnMenu = !MouseHoverBtnClose && !MouseHoverBtnMax && !MouseHoverBtnMin && GetMenuButtonRect().Contains(e.Location);
            MouseHoverBtnApps = !MouseHoverBtnClose && !MouseHoverBtnMax && !MouseHoverBtnMin && !MouseHoverBtnMenu && GetAppsButtonRect().Contains(e.Location);
            MouseHoverBtnStore = !MouseHoverBtnClose && !MouseHoverBtnMax && !MouseHoverBtnMin && !MouseHoverBtnMenu && !MouseHoverBtnApps && GetStoreButtonRect().Contains(e.Location);
            // A hidden button's rectangle is Rectangle.Empty, whose Contains is false for every
            // point, so hidden buttons never become hovered even without the extra flag test.
            MouseHoverBtnMessage = Account.ShowAcountMessages && !MouseHoverBtnClose && !MouseHoverBtnMax && !MouseHoverBtnMin && !MouseHoverBtnMenu && !MouseHoverBtnApps && !MouseHoverBtnStore && GetMessageButtonRect().Contains(e.Location);
            MouseHoverBtnAccount = Account.UseAccount && !MouseHoverBtnClose && !MouseHoverBtnMax && !MouseHoverBtnMin && !MouseHoverBtnMenu && !MouseHoverBtnApps && !MouseHoverBtnStore 
                && !MouseHoverBtnMessage && GetAccountButtonRect().Contains(e.Location);
            // Free-VIP hover depends only on its rectangle; the language, activation and product
            // conditions are applied in DrawButtons and OnMouseClick.
            MouseHoverBtnFreeVip = !MouseHoverBtnClose && !MouseHoverBtnMax && !MouseHoverBtnMin && !MouseHoverBtnMenu && !MouseHoverBtnApps && !MouseHoverBtnStore 
                && !MouseHoverBtnMessage && !MouseHoverBtnAccount && GetFreeVipButtonRect().Contains(e.Location);
        }

        protected override void OnMouseDown(MouseEventArgs e)
        {
            base.OnMouseDown(e);
            // Press flags use the same priority chain as hover, so at most one of these buttons is
            // marked pressed per mouse-down.
            MouseDownBtnMenu = !MouseDownBtnClose && !MouseDownBtnMax && !MouseDownBtnMin && GetMenuButtonRect().Contains(e.Location);
            MouseDownBtnApps = !MouseDownBtnClose && !MouseDownBtnMax && !MouseDownBtnMin && !MouseDownBtnMenu && GetAppsButtonRect().Contains(e.Location);
            MouseDownBtnStore = !MouseDownBtnClose && !MouseDownBtnMax && !MouseDownBtnMin && !MouseDownBtnMenu && !MouseDownBtnApps && GetStoreButtonRect().Contains(e.Location);
            MouseDownBtnMessage = Account.ShowAcountMessages && !MouseDownBtnClose && !MouseDownBtnMax && !MouseDownBtnMin && !MouseDownBtnMenu && !MouseDownBtnApps 
                && !MouseDownBtnStore && GetMessageButtonRect().Contains(e.Location);
            MouseDownBtnAccount = Account.UseAccount && !MouseDownBtnClose && !MouseDownBtnMax && !MouseDownBtnMin && !MouseDownBtnMenu && !MouseDownBtnApps 
                && !MouseDownBtnStore && !MouseDownBtnMessage && GetAccountButtonRect().Contains(e.Location);
            MouseDownBtnFreeVip = !MouseDownBtnClose && !MouseDownBtnMax && !MouseDownBtnMin && !MouseDownBtnMenu && !MouseDownBtnApps 
                && !MouseDownBtnStore && !MouseDownBtnMessage && !MouseDownBtnAccount && GetFreeVipButtonRect().Contains(e.Location);
        }

        protected override void OnMouseUp(MouseEventArgs e)
        {
            base.OnMouseUp(e);
            // Releasing the mouse clears every press flag handled here; the base class handles
            // close, max and min.
            MouseDownBtnApps = MouseDownBtnStore = MouseDownBtnMenu = MouseDownBtnFreeVip = MouseDownBtnMessage = MouseDownBtnAccount = false;
        }

        protected override void OnMouseLeave(EventArgs e)
        {
            base.OnMouseLeave(e);
            // Leaving the window clears every hover flag handled here, so no button stays
            // highlighted.
            MouseHoverBtnApps = MouseHoverBtnStore = MouseHoverBtnMenu = MouseHoverBtnFreeVip = MouseHoverBtnMessage = MouseHoverBtnAccount = false;
        }

        /// <summary>
        /// Clicks are dispatched by location alone, not by the press flags: the first rectangle in
        /// the chain that contains the point wins, and hidden buttons have empty rectangles that
        /// never match.
        /// </summary>
        protected override void OnMouseClick(MouseEventArgs e)
        {
            base.OnMouseClick(e);
            if (GetMenuButtonRect().Contains(e.Location))
            {
                OnMenuButtonClicked();
            }
            else if (GetAppsButtonRect().Contains(e.Location))
            {
                OnAppsButtonClicked();
            }
            else if (GetStoreButtonRect().Contains(e.Location))
            {
                OnStoreButtonClicked();
            }
            else if (GetMessageButtonRect().Contains(e.Location))
            {
                OnMessageButtonClicked();
            }
            else if (GetAccountButtonRect().Contains(e.Location))
            {
                OnAccountButtonClicked();
            }
            else if (GetFreeVipButtonRect().Contains(e.Location) && !Account.IsActived && Lang.IsCurrentLanguageChinese())
            {
                if (App.ProductID.Equals(CommProduct.enumProductID.X_Internal))
                {
                    OnFreeVipButtonClicked();
                }
            }
        }

        #endregion
        #region 重写方法

        /// <summary>
        /// Empty hooks; subclasses override them to act on the matching header button.
        /// </summary>
        protected virtual void OnAppsButtonClicked()
        {
        }

        protected virtual void OnMenuButtonClicked()
        {
        }

        protected virtual void OnStoreButtonClicked()
        {
        }

        protected virtual void OnMessageButtonClicked()
        {
        }

        protected virtual void OnAccountButtonClicked()
        {
        }

        protected virtual void OnFreeVipButtonClicked()
        {
        }

        #endregion        
        #region 绘制

        /// <summary>
        /// For each button the image is chosen in the order pressed, then hovered, then normal. The
        /// caption images are drawn without a null check, while the other images are skipped when
        /// null.
        /// </summary>
        protected override void DrawButtons(Graphics graphics)
        {
            var closeBtnImg = MouseDownBtnClose ? ResMgr.Table.HeaderCloseBtnDown : (MouseHoverBtnClose ? ResMgr.Table.HeaderCloseBtnHover : ResMgr.Table.HeaderCloseBtnNormal);
            graphics.DrawImage(closeBtnImg, GetCloseButtonRect());
            if (MaximizeBox)
            {
                // A maximized window shows the restore images in the max slot.
                var isRestore = WindowState == FormWindowState.Maximized;
                var maxBtnImg = isRestore ? ResMgr.Table.HeaderRestoreBtnNormal : ResMgr.Table.HeaderMaxBtnNormal;
                if (MouseDownBtnMax)
                {
                    maxBtnImg = isRestore ? ResMgr.Table.HeaderRestoreBtnDown : ResMgr.Table.HeaderMaxBtnDown;
                }
                else if (MouseHoverBtnMax)
                {
                    maxBtnImg = isRestore ? ResMgr.Table.HeaderRestoreBtnHover : ResMgr.Table.HeaderMaxBtnHover;
                }
                graphics.DrawImage(maxBtnImg, GetMaxButtonRect());
            }
            if (MinimizeBox)
            {
                var minBtnImg = MouseDownBtnMin ? ResMgr.Table.HeaderMinBtnDown : (MouseHoverBtnMin ? ResMgr.Table.HeaderMinBtnHover : ResMgr.Table.HeaderMinBtnNormal);
                graphics.DrawImage(minBtnImg, GetMinButtonRect());
            }

            Image img;

            img = MouseDownBtnMenu ? ResMgr.Table.HeaderMenuDown : (MouseHoverBtnMenu ? ResMgr.Table.HeaderMenuHover : ResMgr.Table.HeaderMenuNormal);
            // A null resource leaves the slot blank but keeps its rectangle, so hover and click
            // still work there.
            if (img != null)
            {
                graphics.DrawImage(img, GetMenuButtonRect());
            }
            img = MouseDownBtnApps ? ResMgr.Table.HeaderAppsDown : (MouseHoverBtnApps ? ResMgr.Table.HeaderAppsHover : ResMgr.Table.HeaderAppsNormal);
            if (img != null)
            {
                graphics.DrawImage(img, GetAppsButtonRect());
            }
            img = MouseDownBtnStore ? ResMgr.Table.HeaderStoreDown : (MouseHoverBtnStore ? ResMgr.Table.HeaderStoreHover : ResMgr.Table.HeaderStoreNormal);
            if (img != null && ShowStoreButton)
            {
                graphics.DrawImage(img, GetStoreButtonRect());
            }
            if (ShowAccountButton)
            {
                var accountImg = MouseDownBtnAccount ? ResMgr.Table.HeaderAccountDown : (MouseHoverBtnAccount ? ResMgr.Table.HeaderAccountHover : ResMgr.Table.HeaderAccountNormal);
                var accountImgRect = GetAccountButtonRect();
                if (accountImg != null)
                {
                    graphics.DrawImage(accountImg, accountImgRect);
                }
                // DrawButtonAlert is called with a count of 0, so the account badge shows its
                // image without a number.
                if (ShowAccountAlert)
                {
                    DrawButtonAlert(graphics, accountImgRect, ResMgr.Table.HeaderAccountAlert, 0);
                }
            }

            if (Account.ShowAcountMessages)
            {
                var messageImg = MouseDownBtnMessage ? ResMgr.Table.HeaderMessageDown : (MouseHoverBtnMessage ? ResMgr.Table.HeaderMessageHover : ResMgr.Table.HeaderMessageNormal);
                var messageImgRect = GetMessageButtonRect();
                if (messageImg != null)
                {
                    graphics.DrawImage(messageImg, messageImgRect);
                }
                // The message badge appears only for a positive count; DrawButtonAlert prints the
                // digit only for counts 1 to 9.
                if (NewMessageCount > 0)
                {
                    DrawButtonAlert(graphics, messageImgRect, ResMgr.Table.HeaderMessageAlert, NewMessageCount);
                }
            }

            if (!Account.IsActived && Lang.IsCurrentLanguageChinese())
            {
                if (App.ProductID.Equals(CommProduct.enumProductID.X_Internal))
                {
                    var freeVipImg = MouseDownBtnFreeVip ? ResMgr.Table.HeaderFreeVipDown : (MouseHoverBtnFreeVip ? ResMgr.Table.HeaderFreeVipHover : ResMgr.Table.HeaderFreeVipNormal);
                    // The text colour follows the same pressed, hovered, normal order as the
                    // image.
                    string colorString = MouseDownBtnFreeVip ? "#4196EC" : (MouseHoverBtnFreeVip ? "#64a8ec" : "#85888F");
                    string freeVipText = Lang.Get("FreeVip");
                    using (var brush = new SolidBrush(ColorTranslator.FromHtml(colorString)))
                    {
                        // Drawn with the form's Font, the same font GetFreeVipTextRect measures,
                        // so the text fits its rectangle.
                        graphics.DrawString(freeVipText, Font, brush, GetFreeVipTextRect());
                    }
                    graphics.DrawImage(freeVipImg, GetFreeVipImageRect());
                }
            }
        }

        #endregion
        #region 获取Rectangle

        /// <summary>
        /// Rightmost button. At 100% scale with Width 800, the margin is 11 and the size 18, so x =
        /// 771 and y = 14.
        /// </summary>
        protected override Rectangle GetCloseButtonRect()
        {
            return new Rectangle(Width - buttonRightMargin - buttonSize.Width, buttonTopMargin, buttonSize.Width, buttonSize.Height);
        }

        /// <summary>
        /// One slot to the left of close: 800 - 11 - 18 - 9 - 18 = 744 in the same example. It is
        /// empty when there is no MaximizeBox.
        /// </summary>
        protected override Rectangle GetMaxButtonRect()
        {
            if (!MaximizeBox)
            {
                return Rectangle.Empty;
            }
            return new Rectangle(Width - buttonRightMargin - buttonSize.Width - buttonInnerSpacing - buttonSize.Width, buttonTopMargin, buttonSize.Width, buttonSize.Height);
        }

        /// <summary>
        /// Takes the max slot (744) when there is no maximize box; otherwise it sits two slots left
        /// of close, at 800 - 11 - 18 - 18 - 36 = 717.
        /// </summary>
        protected override Rectangle GetMinButtonRect()
        {
            if (!MinimizeBox)
            {
                return Rectangle.Empty;
            }

            if (!MaximizeBox)
            {
                return new Rectangle(Width - buttonRightMargin - buttonSize.Width - buttonInnerSpacing - buttonSize.Width, buttonTopMargin, buttonSize.Width, buttonSize.Height);
            }

            return new Rectangle(Width - buttonRightMargin - buttonSize.Width - buttonInnerSpacing * 2 - buttonSize.Width * 2, buttonTopMargin, buttonSize.Width, buttonSize.Height);
        }

        /// <summary>
        /// A fixed scaled rectangle at (52,20) of size 248x32, independent of Width; DrawTitle
        /// adjusts a copy of it.
        /// </summary>
        protected override Rectangle GetTitleRect()
        {
            return new Rectangle(DpiHelper.GetScaledPoint(52, 20), DpiHelper.GetScaledSize(248, 32));
        }

        /// <summary>
        /// Starts at the close button's x and steps left past each caption button present, then
        /// past a 10-pixel gap and its own width. With both boxes at Width 800: 771, 744, 717, then
        /// 717 - 28 = 689, which leaves a 10-pixel gap before min.
        /// </summary>
        protected Rectangle GetMenuButtonRect()
        {
            var menuLeft = Width - buttonRightMargin - buttonSize.Width;
            if (MaximizeBox)
            {
                menuLeft -= buttonSize.Width + buttonInnerSpacing;
            }
            if (MinimizeBox)
            {
                menuLeft -= buttonSize.Width + buttonInnerSpacing;
            }
            var dx = DpiHelper.GetScaledValue(10, ScaleXY.X);
            menuLeft -= dx + buttonSize.Width;
            return new Rectangle(menuLeft, buttonTopMargin, buttonSize.Width, buttonSize.Height);

        }

        /// <summary>
        /// One slot (9 spacing + 18 width) left of menu: 689 - 27 = 662 in the running example.
        /// </summary>
        protected Rectangle GetAppsButtonRect()
        {
            Rectangle rect = GetMenuButtonRect();
            rect.X -= buttonInnerSpacing + buttonSize.Width;
            return rect;
        }

        /// <summary>
        /// Uses the wider 10-pixel gap: 662 - 28 = 634. It is empty when account messages are off,
        /// and the account and store rectangles then skip it.
        /// </summary>
        protected Rectangle GetMessageButtonRect()
        {
            if (!Account.ShowAcountMessages)
            {
                return Rectangle.Empty;
            }
            var dx = DpiHelper.GetScaledValue(10, ScaleXY.X);
            Rectangle rect = GetAppsButtonRect();
            rect.X -= dx + buttonSize.Width;
            return rect;
        }

        /// <summary>
        /// Starts at the image's x and widens by the text rectangle's width, giving one hit area
        /// that covers the image and the text.
        /// </summary>
        protected Rectangle GetFreeVipButtonRect()
        {
            var imgRect = GetFreeVipImageRect();
            var textRect = GetFreeVipTextRect();
            imgRect.Width += textRect.Width;
            return imgRect;
        }

        /// <summary>
        /// Sits left of message when messages are shown, otherwise left of apps: 606 or 634 in the
        /// example.
        /// </summary>
        protected Rectangle GetAccountButtonRect()
        {
            if (!ShowAccountButton)
            {
                return Rectangle.Empty;
            }
            var dx = DpiHelper.GetScaledValue(10, ScaleXY.X);
            Rectangle rect = Account.ShowAcountMessages ? GetMessageButtonRect() : GetAppsButtonRect();
            rect.X -= dx + buttonSize.Width;
            return rect;
        }

        /// <summary>
        /// Sits left of the nearest visible of account, message and apps. With all of them shown,
        /// 606 - 28 = 578.
        /// </summary>
        protected Rectangle GetStoreButtonRect()
        {
            if (!ShowStoreButton)
            {
                return Rectangle.Empty;
            }
            var dx = DpiHelper.GetScaledValue(10, ScaleXY.X);
            Rectangle rect = ShowAccountButton ? GetAccountButtonRect() : Account.ShowAcountMessages ? GetMessageButtonRect() : GetAppsButtonRect();
            rect.X -= dx + buttonSize.Width;
            return rect;
        }

        /// <summary>
        /// Moves the store rectangle left by the text width plus 4 and widens it by the text width.
        /// With the store at 578 and text 40 pixels wide, x = 534 and width = 58; the text is
        /// measured on every call.
        /// </summary>
        private Rectangle GetFreeVipTextRect()
        {
            var textSize = TextRenderer.MeasureText(Lang.Get("FreeVip"), Font);
            var result = GetStoreButtonRect();
            result.X -= textSize.Width + 4;
            result.Width += textSize.Width;
            return result;
        }

        /// <summary>
        /// Places the image one button width left of the text start, 2 pixels narrower and shorter
        /// than a button. In the example: x = 516, width 16, height 16.
        /// </summary>
        private Rectangle GetFreeVipImageRect()
        {
            var result = GetFreeVipTextRect();
            result.X -= buttonSize.Width;
            result.Width = buttonSize.Width - 2;
            result.Height -= 2;
            return result;
        }

        /// <summary>
        /// Instance fields scaled once, at construction, before the constructor body runs; the
        /// rectangle helpers read them on every call.
        /// </summary>
        private int buttonTopMargin = DpiHelper.GetScaledValue(14, ScaleXY.Y);
        private int buttonRightMargin = DpiHelper.GetScaledValue(11, ScaleXY.X);
        private int buttonInnerSpacing = DpiHelper.GetScaledValue(9, ScaleXY.X);

        #endregion

        /// <summary>
        /// Each form instance creates its own mask; OnLoad sets this field to null when the mask
        /// closes, and every later use checks for that.
        /// </summary>
        private DisableMaskForm disableMask = new DisableMaskForm();

        /// <summary>
        /// Disposes the previous region before replacing it. The region spans the header from 0 to
        /// the wider of Width and 868 scaled pixels, minus a strip 260 scaled pixels wide at the
        /// top right where the buttons sit. At Width 1000 and 100% scale, the excluded rectangle is
        /// (739, 14, 260, 18).
        /// </summary>
        private void UpdateWindowMovingRegion()
        {
            if (windowMovingRegion != null)
            {
                windowMovingRegion.Dispose();
            }

            var titleWidth = DpiHelper.GetScaledValue(868, ScaleXY.X);

            windowMovingRegion = new Region(new Rectangle(0, 0, titleWidth, HEADER_HEIGHT));
            if (Width > titleWidth)
            {
                windowMovingRegion.Union(new Rectangle(titleWidth, 0, Width - titleWidth, HEADER_HEIGHT));
            }

            var excludeWidth = DpiHelper.GetScaledValue(260, ScaleXY.X);
            windowMovingRegion.Exclude(new Rectangle(Width - 1 - excludeWidth, DpiHelper.GetScaledValue(14, ScaleXY.Y), excludeWidth, buttonSize.Height));     //排除右上角按钮的存在
        }

        /// <summary>
        /// Static, so it is computed once when the type is first used, and every instance shares
        /// that DPI scaling.
        /// </summary>
        private static Size buttonSize = DpiHelper.GetScaledSize(18, 18);

        #region 绘制

        /// <summary>
        /// Static brushes that live as long as the process: DrawTitle paints the company line with
        /// zenvitorBrush (MainTileColor) and, through WinTitleBrush, the product title with
        /// winTitleBrush (MainZenvitorColor).
        /// </summary>
        private static Brush winHeaderBrush = new SolidBrush(ResMgr.Table.MainHeaderBackColor);
        private static Brush zenvitorBrush = new SolidBrush(ResMgr.Table.MainTileColor);
        private static Brush winTitleBrush = new SolidBrush(ResMgr.Table.MainZenvitorColor);

        private bool mouseDownBtnMenu = false;
        private bool mouseHoverBtnMenu = false;
        private bool mouseDownBtnApps = false;
        private bool mouseHoverBtnApps = false;
        private bool mouseDownBtnMessage = false;
        private bool mouseHoverBtnMessage = false;
        private bool mouseDownBtnAccount = false;
        private bool mouseHoverBtnFreeVip = false;
        private bool mouseDownBtnFreeVip = false;
        private bool mouseHoverBtnAccount = false;
        private bool mouseDownBtnStore = false;
        private bool mouseHoverBtnStore = false;

        /// <summary>
        /// When App.IsGemsoft is true, only the title is drawn, vertically centred in the title
        /// rectangle. Otherwise the company name and the product title share one enlarged
        /// rectangle: the company name is drawn with no format, so it starts at the top, and the
        /// title is aligned to the bottom.
        /// </summary>
        private void DrawTitle(Graphics graphics)
        {
            if (App.IsGemsoft)
            {
                graphics.DrawString(App.MainWindowTitleText, TitleFont, WinTitleBrush, GetTitleRect(), StrFormat.VCentered);
                return;
            }


            //画产品名称
            var productRect = GetTitleRect();
            // Shifts the rectangle up 3 scaled pixels and adds TitleRectDiff, giving room for both
            // lines.
            productRect.Y -= DpiHelper.GetScaledValue(3, ScaleXY.Y);
            productRect.Height += TitleRectDiff;

            //画管理公司名称
            graphics.DrawString(Application.CompanyName, ZenvitorFont, zenvitorBrush, productRect);


            if (TitleTextFormat != null)
            {
                // Changes the base class's shared format object on every paint, so other users of
                // TitleTextFormat also see the bottom alignment.
                TitleTextFormat.LineAlignment = StringAlignment.Far;
            }

            var title = App.MainWindowTitleText;
            // With no title text only the company line is drawn.
            if (string.IsNullOrEmpty(title))
                return;

            int spacing = TitleTextSpacing;

            if (spacing == 0)
            {
                graphics.DrawString(title, TitleFont, WinTitleBrush, productRect, TitleTextFormat);
                return;
            }

            // Spreads the characters evenly: the average measured width plus the spacing,
            // truncated. For example, 6 characters measuring 120 pixels with spacing 2 give cells
            // 22 wide at offsets 0, 22, 44 and so on. The 10000 width limit keeps the measurement
            // on one line.
            int charWidth = (int)(graphics.MeasureString(title, TitleFont, 10000, TitleTextFormat).Width / title.Length + spacing);
            for (int i = 0; i < title.Length; i++)
            {
                graphics.DrawString(title.Substring(i, 1), TitleFont, WinTitleBrush, new Rectangle(productRect.Left + charWidth * i, productRect.Top, charWidth, productRect.Height), TitleTextFormat);
            }
        }

        /// <summary>
        /// Places a 10x10 scaled badge at the button's bottom-right corner, moved 5 scaled pixels
        /// right so it overhangs. For an 18-pixel button at (606,14): x = 624 - 10 + 5 = 619, y =
        /// 32 - 10 = 22.
        /// </summary>
        private void DrawButtonAlert(Graphics graphics, Rectangle btnRect, Image img, int count)
        {
            var alertImgSize = DpiHelper.GetScaledSize(10, 10);
            var alertImgRect = new Rectangle(btnRect.Right - alertImgSize.Width + DpiHelper.GetScaledValue(5, ScaleXY.X), btnRect.Bottom - alertImgSize.Height, alertImgSize.Width, alertImgSize.Height);
            graphics.DrawImage(img, alertImgRect);
            // Counts of 10 or more show the badge image with no number, since a second digit would
            // not fit the badge.
            if (count > 0 && count < 10)
            {
                // The 6-point font is created and disposed on each call.
                using (var font = new Font("Arial", 6, FontStyle.Bold, GraphicsUnit.Point))
                {
                    graphics.DrawString(count.ToString(), font, Brushes.White, alertImgRect, StrFormat.BothCentered);
                }
            }
        }

        #endregion

        #region Designer

        /// <summary>
        /// Designer container; Dispose releases it when disposing is true and then calls the base
        /// class.
        /// </summary>
        private System.ComponentModel.IContainer components;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.SuspendLayout();
            // 
            // MainFrameForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(96F, 96F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
            this.ClientSize = new System.Drawing.Size(284, 262);
            this.Name = "MainFrameForm";
            this.Text = "MainForm";
            this.ResumeLayout(false);

        }
        #endregion

        #endregion
    }
}
