/*
 * Chooses one of two resource tables on first use and keeps it: the large one when DpiHelper
 * scales 100 to 150 or more. Each table draws its images and icons on demand as placeholder art at
 * base size times Scale, caches them by name under a lock, and returns the same object on later
 * reads. The two tables differ only in Scale.
 */
using System.Collections.Generic;
using System.Drawing;
using Zenvitor.CommUtilities;
using Zenvitor.VideoDownloadCapture.Properties;

namespace Zenvitor.VideoDownloadCapture
{
    /// <summary>
    /// Picks the image set for the display: the large set from 150% scaling up.
    /// </summary>
    public static class ResMgr
    {
        /// <summary>
        /// Set once by Table and never reset, so a later change of display scaling does not switch
        /// tables.
        /// </summary>
        private static ResourceTable table;
        public static ResourceTable Table
        {
            get
            {
                // Worked: a scaled value of 150 or 200 picks the large table (Scale 2); 100 or 125
                // picks the normal one (Scale 1).
                if (table == null)
                    table = DpiHelper.GetScaledValue(100, ScaleXY.X) >= 150 ? (ResourceTable)new VdcLargeResourceTable() : new VdcNormalResourceTable();
                return table;
            }
        }
    }

    /// <summary>
    /// Colours, icons and images of the main window, sized by Scale (1 normal, 2 large).
    /// </summary>
    public abstract class ResourceTable
    {
        /// <summary>
        /// Multiplier for every base size below; an integer, so the normal table draws at base size
        /// and the large one at exactly twice it.
        /// </summary>
        protected abstract int Scale { get; }
        // Locked: the tray's blink timer asks for its icons on a pool thread.
        private readonly Dictionary<string, object> cache = new Dictionary<string, object>();
        /// <summary>
        /// White at alpha 60 of 255, the fill of the Hover images and of HeaderIcon.
        /// </summary>
        protected static readonly Color HoverFill = Color.FromArgb(60, 255, 255, 255);
        /// <summary>
        /// White at alpha 120, twice HoverFill's, the fill of the Down and Selected images.
        /// </summary>
        protected static readonly Color DownFill = Color.FromArgb(120, 255, 255, 255);
        /// <summary>
        /// Outline of the Normal menu images.
        /// </summary>
        protected static readonly Color MenuLine = Color.FromArgb(102, 102, 102);
        /// <summary>
        /// Outline of the Hover menu images, and of LogoAbout and Question.
        /// </summary>
        protected static readonly Color MenuHoverLine = Color.FromArgb(99, 168, 235);

        /// <summary>
        /// Returns the cached image for name, drawing it on the first request. The key is the name
        /// alone, so the size and colours of the first call for a name are what every later call
        /// gets; each property here passes a distinct name.
        /// </summary>
        protected Image Art(string name, int width, int height, Color line, Color fill)
        {
            // The lock covers both the lookup and the drawing, so two threads cannot draw the same
            // name twice.
            lock (cache)
            {
                object art;
                if (!cache.TryGetValue(name, out art))
                    cache[name] = art = Resources.Placeholder(width * Scale, height * Scale, line, fill);
                // The cached object is shared by all callers, so a caller must not dispose it or
                // later reads get a disposed image.
                return (Image)art;
            }
        }

        /// <summary>
        /// Same caching as Art, in the same dictionary and under the same lock, for square icons of
        /// 16 * Scale pixels with a white outline: 16x16 normal, 32x32 large.
        /// </summary>
        protected Icon IconArt(string name, Color fill)
        {
            lock (cache)
            {
                object art;
                // PlaceholderIcon makes the icon from a temporary bitmap that it disposes, so only
                // the Icon is cached.
                if (!cache.TryGetValue(name, out art))
                    cache[name] = art = Resources.PlaceholderIcon(16 * Scale, fill);
                return (Icon)art;
            }
        }

        /// <summary>
        /// These three colours are fixed; VdcNormalResourceTable and VdcLargeResourceTable override
        /// only Scale, so both tables return the same colours.
        /// </summary>
        public virtual Color MainHeaderBackColor { get { return Color.FromArgb(42, 130, 228); } }
        public virtual Color MainTileColor { get { return Color.FromArgb(214, 232, 250); } }
        public virtual Color MainZenvitorColor { get { return Color.White; } }

        /// <summary>
        /// AppIcon, RecordingIcon and PausedIcon differ only in fill, and each is cached under its
        /// own name.
        /// </summary>
        public virtual Icon AppIcon { get { return IconArt("AppIcon", Color.FromArgb(42, 130, 228)); } }
        public virtual Icon RecordingIcon { get { return IconArt("RecordingIcon", Color.Red); } }
        public virtual Icon PausedIcon { get { return IconArt("PausedIcon", Color.Orange); } }

        /// <summary>
        /// 33x33 base with the hover fill, so 66x66 on the large table.
        /// </summary>
        public virtual Image HeaderIcon { get { return Art("HeaderIcon", 33, 33, Color.White, HoverFill); } }
        /// <summary>
        /// The largest image: 124 base and 248 on the large table, an outline over a transparent
        /// fill.
        /// </summary>
        public virtual Image LogoAbout { get { return Art("LogoAbout", 124, 124, MenuHoverLine, Color.Transparent); } }
        /// <summary>
        /// Question shares LogoAbout's outline colour at 32 base.
        /// </summary>
        public virtual Image Question { get { return Art("Question", 32, 32, MenuHoverLine, Color.Transparent); } }
        /// <summary>
        /// Each header button comes as a triple: Normal with a transparent fill, Hover with
        /// HoverFill and Down with DownFill, all 18 base (36 large) with a white outline.
        /// </summary>
        public virtual Image HeaderCloseBtnNormal { get { return Art("HeaderCloseBtnNormal", 18, 18, Color.White, Color.Transparent); } }
        public virtual Image HeaderCloseBtnHover { get { return Art("HeaderCloseBtnHover", 18, 18, Color.White, HoverFill); } }
        public virtual Image HeaderCloseBtnDown { get { return Art("HeaderCloseBtnDown", 18, 18, Color.White, DownFill); } }
        public virtual Image HeaderMaxBtnNormal { get { return Art("HeaderMaxBtnNormal", 18, 18, Color.White, Color.Transparent); } }
        public virtual Image HeaderMaxBtnHover { get { return Art("HeaderMaxBtnHover", 18, 18, Color.White, HoverFill); } }
        public virtual Image HeaderMaxBtnDown { get { return Art("HeaderMaxBtnDown", 18, 18, Color.White, DownFill); } }
        public virtual Image HeaderRestoreBtnNormal { get { return Art("HeaderRestoreBtnNormal", 18, 18, Color.White, Color.Transparent); } }
        public virtual Image HeaderRestoreBtnHover { get { return Art("HeaderRestoreBtnHover", 18, 18, Color.White, HoverFill); } }
        public virtual Image HeaderRestoreBtnDown { get { return Art("HeaderRestoreBtnDown", 18, 18, Color.White, DownFill); } }
        public virtual Image HeaderMinBtnNormal { get { return Art("HeaderMinBtnNormal", 18, 18, Color.White, Color.Transparent); } }
        public virtual Image HeaderMinBtnHover { get { return Art("HeaderMinBtnHover", 18, 18, Color.White, HoverFill); } }
        public virtual Image HeaderMinBtnDown { get { return Art("HeaderMinBtnDown", 18, 18, Color.White, DownFill); } }
        public virtual Image HeaderMenuNormal { get { return Art("HeaderMenuNormal", 18, 18, Color.White, Color.Transparent); } }
        public virtual Image HeaderMenuHover { get { return Art("HeaderMenuHover", 18, 18, Color.White, HoverFill); } }
        public virtual Image HeaderMenuDown { get { return Art("HeaderMenuDown", 18, 18, Color.White, DownFill); } }
        public virtual Image HeaderAppsNormal { get { return Art("HeaderAppsNormal", 18, 18, Color.White, Color.Transparent); } }
        public virtual Image HeaderAppsHover { get { return Art("HeaderAppsHover", 18, 18, Color.White, HoverFill); } }
        public virtual Image HeaderAppsDown { get { return Art("HeaderAppsDown", 18, 18, Color.White, DownFill); } }
        public virtual Image HeaderStoreNormal { get { return Art("HeaderStoreNormal", 18, 18, Color.White, Color.Transparent); } }
        public virtual Image HeaderStoreHover { get { return Art("HeaderStoreHover", 18, 18, Color.White, HoverFill); } }
        public virtual Image HeaderStoreDown { get { return Art("HeaderStoreDown", 18, 18, Color.White, DownFill); } }
        public virtual Image HeaderAccountNormal { get { return Art("HeaderAccountNormal", 18, 18, Color.White, Color.Transparent); } }
        public virtual Image HeaderAccountHover { get { return Art("HeaderAccountHover", 18, 18, Color.White, HoverFill); } }
        public virtual Image HeaderAccountDown { get { return Art("HeaderAccountDown", 18, 18, Color.White, DownFill); } }
        public virtual Image HeaderMessageNormal { get { return Art("HeaderMessageNormal", 18, 18, Color.White, Color.Transparent); } }
        public virtual Image HeaderMessageHover { get { return Art("HeaderMessageHover", 18, 18, Color.White, HoverFill); } }
        public virtual Image HeaderMessageDown { get { return Art("HeaderMessageDown", 18, 18, Color.White, DownFill); } }
        /// <summary>
        /// HeaderFreeVip keeps the same triple as the buttons above it.
        /// </summary>
        public virtual Image HeaderFreeVipNormal { get { return Art("HeaderFreeVipNormal", 18, 18, Color.White, Color.Transparent); } }
        public virtual Image HeaderFreeVipHover { get { return Art("HeaderFreeVipHover", 18, 18, Color.White, HoverFill); } }
        public virtual Image HeaderFreeVipDown { get { return Art("HeaderFreeVipDown", 18, 18, Color.White, DownFill); } }
        /// <summary>
        /// Both alert images are solid red squares, line and fill red, 10 base and 20 large.
        /// </summary>
        public virtual Image HeaderAccountAlert { get { return Art("HeaderAccountAlert", 10, 10, Color.Red, Color.Red); } }
        public virtual Image HeaderMessageAlert { get { return Art("HeaderMessageAlert", 10, 10, Color.Red, Color.Red); } }
        /// <summary>
        /// Tiles use 48 base (96 large) and name their third state Selected rather than Down.
        /// </summary>
        public virtual Image TileDownloadNormal { get { return Art("TileDownloadNormal", 48, 48, Color.White, Color.Transparent); } }
        public virtual Image TileDownloadHover { get { return Art("TileDownloadHover", 48, 48, Color.White, HoverFill); } }
        /// <summary>
        /// Selected uses DownFill, the same fill as the header buttons' Down state.
        /// </summary>
        public virtual Image TileDownloadSelected { get { return Art("TileDownloadSelected", 48, 48, Color.White, DownFill); } }
        public virtual Image TileDetectingNormal { get { return Art("TileDetectingNormal", 48, 48, Color.White, Color.Transparent); } }
        public virtual Image TileDetectingHover { get { return Art("TileDetectingHover", 48, 48, Color.White, HoverFill); } }
        public virtual Image TileDetectingSelected { get { return Art("TileDetectingSelected", 48, 48, Color.White, DownFill); } }
        public virtual Image TileLibraryNormal { get { return Art("TileLibraryNormal", 48, 48, Color.White, Color.Transparent); } }
        public virtual Image TileLibraryHover { get { return Art("TileLibraryHover", 48, 48, Color.White, HoverFill); } }
        public virtual Image TileLibrarySelected { get { return Art("TileLibrarySelected", 48, 48, Color.White, DownFill); } }
        public virtual Image TileRecordNormal { get { return Art("TileRecordNormal", 48, 48, Color.White, Color.Transparent); } }
        public virtual Image TileRecordHover { get { return Art("TileRecordHover", 48, 48, Color.White, HoverFill); } }
        public virtual Image TileRecordSelected { get { return Art("TileRecordSelected", 48, 48, Color.White, DownFill); } }
        public virtual Image TileConvertNormal { get { return Art("TileConvertNormal", 48, 48, Color.White, Color.Transparent); } }
        public virtual Image TileConvertHover { get { return Art("TileConvertHover", 48, 48, Color.White, HoverFill); } }
        public virtual Image TileConvertSelected { get { return Art("TileConvertSelected", 48, 48, Color.White, DownFill); } }
        /// <summary>
        /// Menu images are 16 base (32 large) with a transparent fill, and pair Normal with
        /// MenuLine and Hover with MenuHoverLine; there is no Down state.
        /// </summary>
        public virtual Image AppsMenuAudioEditNormal { get { return Art("AppsMenuAudioEditNormal", 16, 16, MenuLine, Color.Transparent); } }
        public virtual Image AppsMenuAudioEditHover { get { return Art("AppsMenuAudioEditHover", 16, 16, MenuHoverLine, Color.Transparent); } }
        public virtual Image AppsMenuMobileNormal { get { return Art("AppsMenuMobileNormal", 16, 16, MenuLine, Color.Transparent); } }
        public virtual Image AppsMenuMobileHover { get { return Art("AppsMenuMobileHover", 16, 16, MenuHoverLine, Color.Transparent); } }
        public virtual Image AppsMenuiTunesNormal { get { return Art("AppsMenuiTunesNormal", 16, 16, MenuLine, Color.Transparent); } }
        public virtual Image AppsMenuiTunesHover { get { return Art("AppsMenuiTunesHover", 16, 16, MenuHoverLine, Color.Transparent); } }
        public virtual Image AppsMenuMoreNormal { get { return Art("AppsMenuMoreNormal", 16, 16, MenuLine, Color.Transparent); } }
        public virtual Image AppsMenuMoreHover { get { return Art("AppsMenuMoreHover", 16, 16, MenuHoverLine, Color.Transparent); } }
        public virtual Image MainMenuSettingsNormal { get { return Art("MainMenuSettingsNormal", 16, 16, MenuLine, Color.Transparent); } }
        public virtual Image MainMenuSettingsHover { get { return Art("MainMenuSettingsHover", 16, 16, MenuHoverLine, Color.Transparent); } }
        public virtual Image MainMenuUpdateNormal { get { return Art("MainMenuUpdateNormal", 16, 16, MenuLine, Color.Transparent); } }
        public virtual Image MainMenuUpdateHover { get { return Art("MainMenuUpdateHover", 16, 16, MenuHoverLine, Color.Transparent); } }
        public virtual Image MainMenuRegisterNormal { get { return Art("MainMenuRegisterNormal", 16, 16, MenuLine, Color.Transparent); } }
        public virtual Image MainMenuRegisterHover { get { return Art("MainMenuRegisterHover", 16, 16, MenuHoverLine, Color.Transparent); } }
        public virtual Image MainMenuHelpNormal { get { return Art("MainMenuHelpNormal", 16, 16, MenuLine, Color.Transparent); } }
        public virtual Image MainMenuHelpHover { get { return Art("MainMenuHelpHover", 16, 16, MenuHoverLine, Color.Transparent); } }
        public virtual Image MainMenuForumNormal { get { return Art("MainMenuForumNormal", 16, 16, MenuLine, Color.Transparent); } }
        public virtual Image MainMenuForumHover { get { return Art("MainMenuForumHover", 16, 16, MenuHoverLine, Color.Transparent); } }
        public virtual Image ShowMainWinMenuNormal { get { return Art("ShowMainWinMenuNormal", 16, 16, MenuLine, Color.Transparent); } }
        public virtual Image ShowMainWinMenuHover { get { return Art("ShowMainWinMenuHover", 16, 16, MenuHoverLine, Color.Transparent); } }
        public virtual Image OptionsMenuNormal { get { return Art("OptionsMenuNormal", 16, 16, MenuLine, Color.Transparent); } }
        public virtual Image OptionsMenuHover { get { return Art("OptionsMenuHover", 16, 16, MenuHoverLine, Color.Transparent); } }
        public virtual Image AboutMenuNormal { get { return Art("AboutMenuNormal", 16, 16, MenuLine, Color.Transparent); } }
        public virtual Image AboutMenuHover { get { return Art("AboutMenuHover", 16, 16, MenuHoverLine, Color.Transparent); } }
        public virtual Image ExitMenuNormal { get { return Art("ExitMenuNormal", 16, 16, MenuLine, Color.Transparent); } }
        public virtual Image ExitMenuHover { get { return Art("ExitMenuHover", 16, 16, MenuHoverLine, Color.Transparent); } }
        /// <summary>
        /// The recording menu images keep the same Normal/Hover pairing as the other menu images.
        /// </summary>
        public virtual Image PauseRecMenuNormal { get { return Art("PauseRecMenuNormal", 16, 16, MenuLine, Color.Transparent); } }
        public virtual Image PauseRecMenuHover { get { return Art("PauseRecMenuHover", 16, 16, MenuHoverLine, Color.Transparent); } }
        public virtual Image ResumeRecMenuNormal { get { return Art("ResumeRecMenuNormal", 16, 16, MenuLine, Color.Transparent); } }
        public virtual Image ResumeRecMenuHover { get { return Art("ResumeRecMenuHover", 16, 16, MenuHoverLine, Color.Transparent); } }
        public virtual Image StopRecMenuNormal { get { return Art("StopRecMenuNormal", 16, 16, MenuLine, Color.Transparent); } }
        public virtual Image StopRecMenuHover { get { return Art("StopRecMenuHover", 16, 16, MenuHoverLine, Color.Transparent); } }
        public virtual Image ShowRecToolbarMenuNormal { get { return Art("ShowRecToolbarMenuNormal", 16, 16, MenuLine, Color.Transparent); } }
        public virtual Image ShowRecToolbarMenuHover { get { return Art("ShowRecToolbarMenuHover", 16, 16, MenuHoverLine, Color.Transparent); } }
    }

    /// <summary>
    /// Scale 1: every image at its base size.
    /// </summary>
    public class VdcNormalResourceTable : ResourceTable
    {
        protected override int Scale { get { return 1; } }
    }

    /// <summary>
    /// Scale 2: every image at twice its base size; ResMgr.Table picks this table when the scaled
    /// value is 150 or more.
    /// </summary>
    public class VdcLargeResourceTable : ResourceTable
    {
        protected override int Scale { get { return 2; } }
    }
}
