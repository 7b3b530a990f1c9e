/*
 * Works out the application folder and a per-user document folder once, in the static constructor,
 * and exposes paths built from them as static properties. The app folder is the first existing one
 * of the AppDomain base directory, the executable's directory and the current directory, made
 * fully qualified. The run type is picked by which program file sits in that folder. A file from
 * the roaming application-data folder becomes the document folder's Settings.ini when that file is
 * missing. Errors are appended to a log under the document folder instead of being thrown, and the
 * constructor ends by creating the document folder.
 */
using System;
using System.IO;
using System.Xml.Schema;
using System.Windows.Forms;

namespace quameVik.CoreFoundation {
    public class Folder {


        /// <summary>
        /// Holds the resolved app folder with the RuntimeSupportCore suffix appended. If the static
        /// constructor is interrupted, it keeps whatever was last assigned, possibly the empty
        /// string.
        /// </summary>
        private static string mAppFolder;
        /// <summary>
        /// Stays Welmero until GetRunType runs. AppName and AppFile read it.
        /// </summary>
        private static RunType mAppType;
        /// <summary>
        /// Read only by CheckFolder(). Nothing shown changes it from true.
        /// </summary>
        private static bool mblnCreateDoc;
        private static bool mblnCreateTemp;
        /// <summary>
        /// Empty means the document folder has not been worked out yet. DocumentFolder fills it on
        /// first read and reuses it after that.
        /// </summary>
        private static string mDocFolder;
        private static string mLangName;

        /// <summary>
        /// The defaults are assigned before the try block, so the catch path leaves every field
        /// defined. Reading ConfigIniFile or calling LogError computes and caches DocumentFolder
        /// from mAppFolder as it stands at that moment. Any such read must therefore come after
        /// mAppFolder is final.
        /// </summary>
        static Folder() {
            mAppFolder = string.Empty;
            mAppType = RunType.Welmero;
            mblnCreateDoc = true;
            mblnCreateTemp = true;
            mDocFolder = string.Empty;
            mLangName = string.Empty;
            try
            {
                // BaseDirectory normally ends with a backslash. Trimming it first keeps the
                // appended suffix from producing a doubled separator, for example "C:\App\"
                // becomes "C:\App" before the suffix is added.
                mAppFolder = Folder.GetBaseDirectory(AppDomain.CurrentDomain).TrimEnd('\\') + RuntimeSupport.RuntimeSupportCore.exnYuFjoV(442);
                if (!Folder.IsValidFolder(mAppFolder))
                {
                    // Unlike the first candidate, this one is joined with Path.Combine.
                    mAppFolder = Folder.CombinePath(Folder.GetExecutablePath().TrimEnd('\\'), RuntimeSupport.RuntimeSupportCore.exnYuFjoV(442));
                    if (!Folder.IsValidFolder(mAppFolder))
                    {
                        // Last resort, used without checking that it exists.
                        mAppFolder = Environment.CurrentDirectory.TrimEnd('\\') + RuntimeSupport.RuntimeSupportCore.exnYuFjoV(442);
                    }
                }
                // The path is normalised without its suffix and then the suffix is appended again,
                // so the stored value is fully qualified and ends the same way the candidates did.
                mAppFolder = Folder.NormalizePath(mAppFolder) + RuntimeSupport.RuntimeSupportCore.exnYuFjoV(442);
                // Must follow the final assignment of mAppFolder, because GetRunType looks for
                // program files in that folder.
                mAppType = Folder.GetRunType();
                mLangName = Folder.GetLangName();
                string oldConfigFile = Folder.CombinePath(Folder.GetAppDataFolder(), RuntimeSupport.RuntimeSupportCore.exnYuFjoV(1062));
                // The move happens only when the old file exists and Settings.ini does not, so an
                // existing Settings.ini is never overwritten. File.Move needs the destination
                // folder to exist, and CheckFolder creates it only after this block.
                if (File.Exists(oldConfigFile) && !File.Exists(Folder.GetConfigPath()))
                {
                    File.Move(oldConfigFile, ConfigIniFile);
                }
            }
            catch (Exception ex)
            {
                // The exception is logged and not rethrown, so type initialisation still succeeds
                // and CheckFolder below still runs.
                Folder.LogError(ex.ToString(), RuntimeSupport.RuntimeSupportCore.exnYuFjoV(1090));
            }
            // Placed outside the try block so the document folder is attempted on both the success
            // path and the error path.
            Folder.CheckFolder();
        }

        public Folder() {
        }

        private static string GetLangName() {
            return null;
        }

        /// <summary>
        /// Enum.GetValues returns members sorted by underlying value. If several program files are
        /// present, the member with the lowest value wins. With none present the result is Welmero.
        /// </summary>
        private static RunType GetRunType() {
            foreach (RunType type in Enum.GetValues(typeof(RunType)))
            {
                if (File.Exists(Path.Combine(mAppFolder, type.ToString() + ".exe")))
                    return type;
            }
            return RunType.Welmero;
        }

        /// <summary>
        /// Creates only the document folder, and only while mblnCreateDoc is true.
        /// </summary>
        public static void CheckFolder()
        {
            if (mblnCreateDoc)
                CheckFolder(DocumentFolder);
        }

        /// <summary>
        /// Directory.CreateDirectory does nothing for an existing folder, so an existing path also
        /// returns true. Any failure is logged and returns false.
        /// </summary>
        public static bool CheckFolder(string path)
        {
            try
            {
                Directory.CreateDirectory(path);
                return true;
            }
            catch (Exception ex)
            {
                LogError(ex.ToString(), "CheckFolder");
                return false;
            }
        }

        private static void CheckFolder(string path, bool blnCheckDoc)
        {
        }

        public static bool ClearFolder()
        {
            return true;
        }

        public static bool ClearFolder(string path)
        {
            return true;
        }

        public static string GetTempFilePath()
        {
            return null;
        }

        public static string PathFormat(string path)
        {
            return null;
        }

        public static string AlbumThumbsFolder
        {
            get
            {
                return null;
            }
        }

        public static string AppFile
        {
            get
            {
                // Follows the detected run type. For the default Welmero it is
                // AppFolder\Welmero.exe.
                return Path.Combine(mAppFolder, AppName + ".exe");
            }
        }

        public static string AppFolder {
            get {
                return mAppFolder;
            }
        }

        public static string AppName
        {
            get
            {
                return mAppType.ToString();
            }
        }

        public static RunType AppType
        {
            get
            {
                return mAppType;
            }
        }

        public static string BackupAppRecordFolder
        {
            get
            {
                return null;
            }
        }

        public static string BackupFolder
        {
            get
            {
                return null;
            }
        }

        public static string CacheAppIconFolder
        {
            get
            {
                return null;
            }
        }

        public static string CacheContact
        {
            get
            {
                return null;
            }
        }

        public static string CacheDeviceIconFolder
        {
            get
            {
                return null;
            }
        }

        public static string CacheFolder
        {
            get
            {
                return null;
            }
        }

        public static string CacheGameStoreFolder
        {
            get
            {
                return null;
            }
        }

        public static string CachePackagesFolder {
            get {
                return null;
            }
        }
        public static string CacheStrongInstallAuthorizedFolder {
            get {
                return null;
            }
        }
        public static string CacheStrongInstallFolder {
            get {
                return null;
            }
        }
        public static string CacheWebFolder {
            get {
                return null;
            }
        }
        public static string ConfigIniFile {
            get {
                // Reading this property triggers the one-time computation of DocumentFolder.
                return Path.Combine(DocumentFolder, "Settings.ini");
            }
        }
        public static string ConfigServerIniFile {
            get {
                return Path.Combine(DocumentFolder, "Server.ini");
            }
        }
        public static string CrashLogDeviceInfo {
            get {
                return null;
            }
        }
        public static string CrashLogDeviceInstalledSoft {
            get {
                return null;
            }
        }
        public static string CrashLogPCInfo {
            get {
                return null;
            }
        }
        public static string CrashLogWebOperateInfo {
            get {
                return null;
            }
        }
        public static string Deb {
            get {
                return null;
            }
        }
        public static string DocumentFolder {
            get {
                // The probe list is fixed and does not depend on mAppType. For example, an app
                // folder holding only Dongbo.exe gives My Documents\Dongbo\ with a trailing
                // separator.
                if (mDocFolder.Length == 0)
                {
                    // Named as the history window names it: by the first of these programs in the app folder.
                    string name = "Welmero";
                    foreach (string exe in new string[] { "Welmero", "iClover", "Dongbo" })
                    {
                        if (File.Exists(Path.Combine(mAppFolder, exe + ".exe"))) { name = exe; break; }
                    }
                    // Cached on first read, so later changes to mAppFolder no longer affect the
                    // document folder.
                    mDocFolder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), name) + Path.DirectorySeparatorChar;
                }
                return mDocFolder;
            }
        }
        public static string DownloadFolder {
            get {
                return Path.Combine(DocumentFolder, "Download");
            }
        }
        public static string Emoticon {
            get {
                return null;
            }
        }
        public static string ErrorImage
        {
            get
            {
                return null;
            }
        }

        public static string FirmwareFolder {
            get {
                return null;
            }
        }
        public static string LangFolder {
            get {
                // Built from the app folder, not the document folder.
                return Path.Combine(mAppFolder, "Lang");
            }
        }
        public static string LangName {
            get {
                return null;
            }
        }
        public static LanguageType LangType
        {
            get
            {
                return default(LanguageType);
            }
        }

        public static string LyricsFolder {
            get {
                return null;
            }
        }
        public static string M4rFolder {
            get {
                return null;
            }
        }
        public static string Mp4Folder {
            get {
                return null;
            }
        }
        public static string Plugins {
            get {
                return null;
            }
        }
        public static string PublicStaging {
            get {
                return null;
            }
        }
        public static string RingtoneFolder {
            get {
                return null;
            }
        }
        public static string ScreenShotFolder {
            get {
                return null;
            }
        }
        public static string TempFolder {
            get {
                return null;
            }
        }
        public static string VideoFolder {
            get {
                return null;
            }
        }
        public static string WallPaperFolder {
            get {
                return null;
            }
        }

        internal static string GetBaseDirectory(AppDomain domain)
        {
            // BaseDirectory usually ends with a separator, which is why the static constructor
            // trims it.
            return domain.BaseDirectory;
        }

        internal static bool IsValidFolder(string path)
        {
            return Directory.Exists(path);
        }

        internal static string GetExecutablePath()
        {
            return Path.GetDirectoryName(Application.ExecutablePath);
        }

        internal static string CombinePath(string path1, string path2)
        {
            return Path.Combine(path1, path2);
        }

        internal static string NormalizePath(string path)
        {
            // Resolves relative parts and drops the trailing separator, for example "C:\App\x\..\"
            // becomes "C:\App".
            return Path.GetFullPath(path).TrimEnd(Path.DirectorySeparatorChar);
        }

        internal static string GetAppDataFolder()
        {
            return Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData);
        }

        internal static string GetConfigPath()
        {
            // Same path as ConfigIniFile, so both checks in the static constructor target one
            // file.
            return ConfigIniFile;
        }

        internal static void LogError(string message, string source)
        {
            try
            {
                // Reading DocumentFolder here can be its first read, which fixes the cached
                // document folder.
                string folder = Path.Combine(DocumentFolder, "Log");
                Directory.CreateDirectory(folder);
                // Appends one UTF-8 line per error in the form timestamp, source, message, ending
                // in CRLF.
                File.AppendAllText(Path.Combine(folder, "Exception.log"), string.Format("{0:yyyy-MM-dd HH:mm:ss} {1} {2}\r\n", DateTime.Now, source, message), System.Text.Encoding.UTF8);
            }
            catch
            {
            }
        }
    }
}
