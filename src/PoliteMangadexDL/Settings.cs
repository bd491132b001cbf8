using System;
using System.Collections.Generic;
using System.IO;
using System.Security.Cryptography;
using System.Text;

namespace PoliteMangadexDL
{
    /// <summary>
    /// Every value is stored as a string under a key, with booleans as "yes"/"no". With a null
    /// database nothing is loaded, leaving null strings and lists and zero numbers.
    /// </summary>
    public class Settings
    {
        public enum eStart { none, check, get };

        public string dbformat;
        

        public string username;             // user credentials
        public string userid;               // used to verify the 2 match
        public string password;             // saved encrypted
        public string cookies;              // last used cookies - encrypted when saved
        public string authToken;            // last used authtoken - encrypted when saved
        public string refreshToken;         // last used refreshToken - encrypted when saved

        public DateTime lastTime;           // start time for any operation (stored in UTC time)

        public string saveDir;              // save folder root + path/file format
        public string saveHDir;             // save H-folder
        public string saveFormat;           // save file format
        public string saveName;             // save file name format
        public string hSaveName;            // save H file name format

        public bool noTilde;                // replace ~ chars in save folders/filenames
        public bool chapInitialPad;         // pad c1.5 to "c001.5" in filenames
        public List<string> getLanguages;            // selected chapter language image(s) to get (filter)
        public List<string> titleLanguages;          // select titles to use for pmd
        public string theme;                // form theme

        public bool execute;                // after a get chapters call, run a function on MangaPriority.txt
        public string executeCmd;           // the command line to execute

        public bool renameFolder;           // if title is renamed, rename the folder too

        public eStart start;                // action to take at start
        
        public bool doSchedule;             // start an automatic scheduled Check<=>Get cycle
        public int scheduleHours;           // the # hours between Checks
        
        public int delayMin;                // min delay in seconds between api calls
        public int delayMax;                // max delay in seconds between api calls

        public bool pmdUpdate;              // check for program updates on startup
        public DateTime lastUpdateCheck;    // the last time we did a git update check

        public bool getOldChapters;         // get older chapters (pre priority change)

        public bool showCovers;             // shows the manga cover image in the Files form
        public bool showCoversH;            // shows the manga cover image in the Files form for H-titles
        public bool limitCovers;            // limit the size of the cover image
        public int limitCoversSize;         // the max # pixels of the cover image if limiting

        public bool retryErrors;            // retry http errors (default 10 times)
        public int retryTimes;              // the # http retries to perform when errors

        /// <summary>
        /// Must be the same bytes in _Encrypt and _Decrypt. Changing it makes every stored secret
        /// decrypt to "".
        /// </summary>
        readonly byte[] optionalEntropy = { 0x00, 0x00, 0x00, 0x00 };   // placeholder: some extra randomness for password seed
        /// <summary>
        /// Added before encryption and checked after decryption, to tell our plaintext apart from
        /// bytes that decrypt but were not written by _Encrypt.
        /// </summary>
        const string encPfx = "!@#";        // encryption prefix

        public Settings(Database db)
        {
            if (db == null)
                return;

            // Default save root is "manga" under the database's folder, or under the user's
            // Personal folder when no database file is known.
            string saveDir = Global.dbFile != null ? Path.GetDirectoryName(Global.dbFile) : 
                Environment.GetFolderPath(Environment.SpecialFolder.Personal);
            saveDir = Path.Combine(saveDir, "manga");

            dbformat = db.GetSetting("dbformat", "old");

            username = db.GetSetting("username", "");
            userid = db.GetSetting("userid", "");
            password = db.GetSetting("password", "");
            authToken = db.GetSetting("authToken", "");
            refreshToken = db.GetSetting("refreshToken", "");
            cookies = db.GetSetting("cookies", "");

            this.saveDir = db.GetSetting("saveDir", saveDir);
            saveHDir = db.GetSetting("saveHDir", "");
            saveFormat = db.GetSetting("saveFormat", ".cbz");
            noTilde = db.GetSetting("noTilde", "no") == "yes";
            chapInitialPad = db.GetSetting("chapInitialPad", "yes") == "yes";
            saveName = db.GetSetting("saveName", @"{%s}\{%s}{ v%02v}{ c%03c}{ %t}{ - %03p}{ [%g]}{%e}");
            hSaveName = db.GetSetting("hSaveName", "");

            execute = db.GetSetting("execute", "  no") == "yes";
            executeCmd = db.GetSetting("executeCmd", "\"yourprogram.exe\" \"{pri}\" \"{filename}\"");
            renameFolder = db.GetSetting("renameFolder", "no") == "yes";

            theme = db.GetSetting("theme", "*Default Light");

            // Stored as comma lists with empty entries dropped, so "en,,jp" gives two items.
            getLanguages = new List<string>(db.GetSetting("languages", "").Split(Global.commaChar, StringSplitOptions.RemoveEmptyEntries));
            titleLanguages = new List<string>(db.GetSetting("titleLanguages", "").Split(Global.commaChar, StringSplitOptions.RemoveEmptyEntries));

            // "gb" is mapped to "en", which is appended at the end of the list. Remove drops only
            // the first "gb".
            if (getLanguages.Contains("gb"))
            {
                getLanguages.Remove("gb");
                getLanguages.Add("en");
            }

            // The filters never stay empty: chapters default to English, titles to five languages.
            if (getLanguages.Count == 0)
                getLanguages.Add("en");
            if (titleLanguages.Count == 0)
                titleLanguages.AddRange(new List<string>() {"en", "jp", "kr", "cn", "hk" });

            string s = db.GetSetting("lastTime", "");
            // Saved as UTC text, and parsing it back is left to Database.DateTimeParse. A missing
            // value starts from the current time.
            lastTime = String.IsNullOrWhiteSpace(s) ? DateTime.Now : Database.DateTimeParse(s);

            // Enum.TryParse is case-sensitive here and also accepts numbers, so "1" gives check.
            // Anything else unparsable falls back to none.
            if (!Enum.TryParse(db.GetSetting("startAction", "none"), out start))
                start = eStart.none;

            doSchedule = db.GetSetting("doSchedule", "no") == "yes";
            if (!int.TryParse(db.GetSetting("scheduleHours", "2"), out scheduleHours))
                scheduleHours = 2;
            if (!int.TryParse(db.GetSetting("delayMin", "1"), out delayMin))
                delayMin = 1;
            if (!int.TryParse(db.GetSetting("delayMax", "1"), out delayMax))
                delayMax = 1;

            // Keeps delayMin <= delayMax so the pair always forms a range: 5 and 2 become 2 and 5.
            // Negative values are not rejected.
            if (delayMin > delayMax)
            {
                int swap = delayMin;
                delayMin = delayMax;
                delayMax = swap;
            }

            getOldChapters = db.GetSetting("getOldChapters", "yes") == "yes";

            pmdUpdate = db.GetSetting("pmdUpdate", "yes") == "yes";
            s = db.GetSetting("lastUpdateTime", "");
            // With no stored value, the last update check counts as seven days ago.
            lastUpdateCheck = String.IsNullOrWhiteSpace(s) ? DateTime.Now - TimeSpan.FromDays(7) : Database.DateTimeParse(s);

            showCovers = db.GetSetting("showCovers", "yes") == "yes";
            showCoversH = db.GetSetting("showCoversH", "yes") == "yes";
            limitCovers = db.GetSetting("limitCovers", "yes") == "yes";
            // The key is "limitCoverSize", unlike the field name. Save uses the same key, and the
            // two must stay equal.
            if (!int.TryParse(db.GetSetting("limitCoverSize", "500"), out limitCoversSize))
                limitCoversSize = 500;
            retryErrors = db.GetSetting("retryErrors", "yes") == "yes";
 
            if (!int.TryParse(db.GetSetting("retryTimes", "10"), out retryTimes))
                retryTimes = 10;
            // Capped at 100 but not floored, so zero or negative values pass through.
            if (retryTimes > 100)
                retryTimes = 100;

            // get the sensetive  data
            password = _Decrypt(password);
            authToken = _Decrypt(authToken);
            refreshToken = _Decrypt(refreshToken);
            cookies = _Decrypt(cookies);
        }

        /// <summary>
        /// Writes every field. Secrets are always re-encrypted, so a "raw:" value is replaced by
        /// ciphertext on the first save. Null language lists make string.Join throw.
        /// </summary>
        public void Save(Database db)
        {
            // save settings
            if (db == null)
                return;

            db.SaveSetting("dbformat", dbformat);

            db.SaveSetting("username", username);
            db.SaveSetting("userid", userid);
            db.SaveSetting("password", _Encrypt(password));
            db.SaveSetting("cookies", _Encrypt(cookies));
            db.SaveSetting("authToken", _Encrypt(authToken));
            db.SaveSetting("refreshToken", _Encrypt(refreshToken));
            // Fixed format with no zone marker, so whoever reads it must treat it as UTC.
            db.SaveSetting("lastTime", lastTime.ToUniversalTime().ToString("yyyy-MM-dd HH:mm:ss"));

            db.SaveSetting("saveDir", saveDir);
            db.SaveSetting("saveHDir", saveHDir);
            db.SaveSetting("saveFormat", saveFormat);
            db.SaveSetting("noTilde", noTilde ? "yes" : "no");
            db.SaveSetting("chapInitialPad", chapInitialPad ? "yes" : "no");
            db.SaveSetting("saveName", saveName);
            db.SaveSetting("hSaveName", hSaveName);

            db.SaveSetting("startAction", start.ToString());
            db.SaveSetting("doSchedule", doSchedule ? "yes" : "no");
            db.SaveSetting("scheduleHours", scheduleHours.ToString());
            db.SaveSetting("delayMin", delayMin.ToString());
            db.SaveSetting("delayMax", delayMax.ToString());
            db.SaveSetting("pmdUpdate", pmdUpdate ? "yes" : "no");
            db.SaveSetting("getOldChapters", getOldChapters ? "yes" : "no");
            db.SaveSetting("lastUpdateTime", lastUpdateCheck.ToUniversalTime().ToString("yyyy-MM-dd HH:mm:ss"));
            db.SaveSetting("showCovers", showCovers ? "yes" : "no");
            db.SaveSetting("showCoversH", showCoversH ? "yes" : "no");
            db.SaveSetting("limitCovers", limitCovers ? "yes" : "no");
            db.SaveSetting("limitCoverSize", limitCoversSize.ToString());
            db.SaveSetting("retryErrors", retryErrors ? "yes" : "no");
            db.SaveSetting("retryTimes", retryTimes.ToString());

            db.SaveSetting("execute", execute ? "yes" : "no");
            db.SaveSetting("executeCmd", executeCmd);
            db.SaveSetting("renameFolder", renameFolder ? "yes" : "no");
            db.SaveSetting("theme", theme);
            db.SaveSetting("languages", string.Join(",", getLanguages));
            db.SaveSetting("titleLanguages", string.Join(",", titleLanguages));
        }

        /// <summary>
        /// Replaces the whole stored list. An empty list stores "".
        /// </summary>
        public void SaveDlqChapters(Database db, List<string> chapterIds)
        {
            // save dlq chapter IDs
            if (db == null)
                return;

            db.SaveSetting("dlqChapters", string.Join(",", chapterIds));
        }

        /// <summary>
        /// CurrentUser scope means only the same Windows account can decrypt, so copying the
        /// database to another account loses these secrets. Null input encrypts as just the prefix,
        /// which decrypts to "".
        /// </summary>
        public string _Encrypt(string intext)
        {
            // not much, but at least the user password/userid/usercert is encrypted on disk
            return Convert.ToBase64String(
                ProtectedData.Protect(Encoding.Unicode.GetBytes(encPfx + intext), optionalEntropy, DataProtectionScope.CurrentUser));
        }

        /// <summary>
        /// A null argument throws at StartsWith.
        /// </summary>
        public string _Decrypt(string intext)
        {
            // not much, but at least the user password/userid/usercert is encrypted on disk
            if (intext.StartsWith("raw:"))
                return intext.Substring(4);     // allow for unencrypted passwords

            try
            {
                string s = Encoding.Unicode.GetString(
                    ProtectedData.Unprotect(Convert.FromBase64String(intext), optionalEntropy, DataProtectionScope.CurrentUser));

                // No prefix means the data decrypted but was not written by _Encrypt.
                if (s.StartsWith(encPfx))
                {
                    return s.Substring(encPfx.Length);
                }
                return "";      // not decrypted

            }
            catch (CryptographicException)
            {
                // A different user or altered ciphertext ends up here, giving "", the same as a
                // never-set value.
                return "";      // not decrypted
            }
        }
    }
}
