/*
 * Stores the program's persistent state in a single SQLite file: settings, scanlation groups,
 * authors, series with cover images, chapters, colour themes and a queue of pending fetches. Init
 * opens the file and builds the tables on first use, so it must run before any other instance
 * method. Each entity kind pairs a Save method, which upserts a row and then records the object in
 * a per-kind dictionary cache, with Get methods that check that cache first and fill it from the
 * database on a miss. Cached objects are the same instances callers saved or received, so changing
 * one alters what later Get calls return even before it is saved again. A static language table
 * converts between numeric ids, short codes and display names.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Data.SQLite;
using System.Globalization;

namespace PoliteMangadexDL
{
	public class Database
	{
		/// <summary>
		/// Language table shared by every instance; the three lookup maps below are built from it,
		/// so each id, abbreviation and full name must stay unique or ToDictionary throws during
		/// type initialisation.
		/// </summary>
		public static HashSet<Language> Languages = new HashSet<Language>
		{
			new Language{ id = 19, abbrev = "sa",    full = "Arabic" },
			new Language{ id = 22, abbrev = "bd",    full = "Bengali" },
			new Language{ id = 14, abbrev = "bg",    full = "Bulgarian" },
			new Language{ id = 37, abbrev = "mm",    full = "Burmese" },
			new Language{ id = 33, abbrev = "ct",    full = "Catalan" },
			new Language{ id = 21, abbrev = "cn",    full = "Chinese (Simp)" },
			new Language{ id = 35, abbrev = "hk",    full = "Chinese (Trad)" },
			new Language{ id = 24, abbrev = "cz",    full = "Czech" },
			new Language{ id = 20, abbrev = "dk",    full = "Danish" },
			new Language{ id =  5, abbrev = "nl",    full = "Dutch" },
			new Language{ id =  1, abbrev = "en",    full = "English" },
			new Language{ id = 34, abbrev = "ph",    full = "Filipino" },
			new Language{ id = 11, abbrev = "fi",    full = "Finnish" },
			new Language{ id = 10, abbrev = "fr",    full = "French" },
			new Language{ id =  8, abbrev = "de",    full = "German" },
			new Language{ id = 13, abbrev = "gr",    full = "Greek" },
			new Language{ id = 39, abbrev = "il",    full = "Hebrew" },
			new Language{ id = 40, abbrev = "in",    full = "Hindi" },
			new Language{ id =  9, abbrev = "hu",    full = "Hungarian" },
			new Language{ id = 27, abbrev = "id",    full = "Indonesian" },
			new Language{ id =  6, abbrev = "it",    full = "Italian" },
			new Language{ id =  2, abbrev = "jp",    full = "Japanese" },
			new Language{ id = 28, abbrev = "kr",    full = "Korean" },
			new Language{ id = 38, abbrev = "lt",    full = "Lithuanian" },
			new Language{ id = 31, abbrev = "my",    full = "Malay" },
			new Language{ id = 25, abbrev = "mn",    full = "Mongolian" },
			new Language{ id = 42, abbrev = "no",    full = "Norwegian" },
			new Language{ id = 30, abbrev = "ir",    full = "Persian" },
			new Language{ id =  3, abbrev = "pl",    full = "Polish" },
			new Language{ id = 16, abbrev = "br",    full = "Portuguese (Br)" },
			new Language{ id = 17, abbrev = "pt",    full = "Portuguese (Pt)" },
			new Language{ id = 23, abbrev = "ro",    full = "Romanian" },
			new Language{ id =  7, abbrev = "ru",    full = "Russian" },
			new Language{ id =  4, abbrev = "rs",    full = "Serbo-Croatian" },
			new Language{ id = 15, abbrev = "es",    full = "Spanish (Es)" },
			new Language{ id = 29, abbrev = "mx",    full = "Spanish (LATAM)" },
			new Language{ id = 18, abbrev = "se",    full = "Swedish" },
			new Language{ id = 32, abbrev = "th",    full = "Thai" },
			new Language{ id = 26, abbrev = "tr",    full = "Turkish" },
			new Language{ id = 36, abbrev = "ua",    full = "Ukrainian" },
			new Language{ id = 12, abbrev = "vn",    full = "Vietnamese" },
		};
		/// <summary>
		/// Static initialisers run in textual order, so these maps must stay below Languages; moved
		/// above it, they would read a null set.
		/// </summary>
		public static Dictionary<int, Language> LanguageIdMap = Languages.ToDictionary(l => l.id, l => l);
		public static Dictionary<string, Language> LanguageAbbrevMap = Languages.ToDictionary(l => l.abbrev, l => l);
		public static Dictionary<string, Language> LanguageFullMap = Languages.ToDictionary(l => l.full, l => l);

		/// <summary>
		/// Written to the settings table as "dbVersion" only when Init creates a new file.
		/// </summary>
		public const string VERSION = "5.0";
		/// <summary>
		/// Invariant 24-hour layout used to store series and chapter times as text; the Save
		/// methods convert to UTC before formatting, e.g. "2021-03-04 17:05:09".
		/// </summary>
		public const string TimeFormat = "yyyy-MM-dd HH:mm:ss";

		/// <summary>
		/// Set by Init and used by every query; Close disposes it, after which this instance cannot
		/// run further commands.
		/// </summary>
		public SQLiteConnection _conn;

		#region Data Objects
		public class Group
		{
			/// <summary>
			/// Stored in the tgroup table, whose name avoids the SQL keyword GROUP.
			/// </summary>
			public string id;
			public string name;
			public bool ignore;
		}

		public class Author
		{
			public string id;
			public string name;
			public bool favorite;
		}

		public class Language
		{
			public int id;
			public string full;
			public string abbrev;
		}

		/// <summary>
		/// Persisted by SaveSeries and rebuilt by _seriesReadCommon; authors and artists are
		/// author-table ids kept as comma-joined text in one column each.
		/// </summary>
		public class Series
		{
			public string id;
			public string name;
			public string forceName;
			public List<string> authors = new List<string>();
			public List<string> artists = new List<string>();
			public DateTime lastUpdate;
			public bool favorite;
			/// <summary>
			/// Persisted in the imageName column; the image bytes themselves go through
			/// SaveSeriesImage and GetSeriesImage.
			/// </summary>
			public string imageId;
			public bool fixedImage;
			public int priority;
			public bool h;
			/// <summary>
			/// Display name: a non-blank forceName wins, then a non-blank name, else "(New
			/// Series)"; e.g. forceName "  " and name "Foo" gives "Foo".
			/// </summary>
			public string showName => string.IsNullOrWhiteSpace(forceName) ? (string.IsNullOrWhiteSpace(name) ? "(New Series)" : name) : forceName;
		}

		/// <summary>
		/// SaveChapter persists every field except hash, baseUrl and pageIds, so those three are
		/// lost when a chapter is reloaded from the database.
		/// </summary>
		public class Chapter
		{
			public string id;
			public string series;
			public string title;
			public string volume;
			public string chapter;
			/// <summary>
			/// Stored in the tgroup column as the id of a Group row.
			/// </summary>
			public string group;
			/// <summary>
			/// Holds a language abbreviation such as "en", not a numeric id.
			/// </summary>
			public string language;
			public DateTime time;
			public bool got;
			public string hash;
			public string baseUrl;
			public List<string> pageIds;
		}

		public class ThemeItem
		{
			public string item;
			/// <summary>
			/// Persisted in the theme table's "which" column.
			/// </summary>
			public string fgbg;
			public string colType;
			public string color;
		}

		/// <summary>
		/// Written to the fetch table as its integer value (SERIES 0, AUTHOR 1, GROUP 2, COVER 3),
		/// so reordering members changes the meaning of stored rows.
		/// </summary>
		public enum eFetchType
		{
			SERIES,
			AUTHOR,
			GROUP,
			COVER,
		}
		#endregion

		#region Utility Functions
		/// <summary>
		/// Parses a stored timestamp by first trying an exact match against TimeFormat with the
		/// invariant culture, then a general culture-dependent parse, and returns Global.NoTime
		/// when both fail, so callers never receive an exception.
		/// </summary>
		public static DateTime DateTimeParse(string str)
		{
			// A " +0" suffix is added to the input before either parse attempt.
			str += " +0";
			if (DateTime.TryParseExact(str, TimeFormat, CultureInfo.InvariantCulture, DateTimeStyles.None, out DateTime date))
				return date;
			if (DateTime.TryParse(str, out date))
				return date;
			return Global.NoTime;
		}

		public static string GetLanguageAbbrev(int id)
		{
			// Returns an empty string for an id missing from the table; GetLanguageFull does the
			// same.
			return LanguageIdMap.TryGetValue(id, out Language lang) ? lang.abbrev : "";
		}

		public static string GetLanguageFull(int id)
		{
			return LanguageIdMap.TryGetValue(id, out Language lang) ? lang.full : "";
		}
		#endregion

		/// <summary>
		/// Opens the database file, creating its folder, the file and all seven tables when it does
		/// not exist yet; an existing file is opened as is, with no check of its tables or version.
		/// readOnly adds "Read Only=True" to the connection string.
		/// </summary>
		public void Init(string filename, bool readOnly = false)
		{
			// Create if necessary
			bool create = false;
			// The create flag is recorded before opening because CreateFile leaves an empty file,
			// which later Exists checks could not tell apart from a finished database.
			if (!File.Exists(filename))
			{
				Directory.CreateDirectory(Path.GetDirectoryName(filename));
				SQLiteConnection.CreateFile(filename);
				create = true;
			}

			// Connect and open
			_conn = new SQLiteConnection($"Data Source={filename};Version=3;PRAGMA journal_mode=WAL;{(readOnly ? "Read Only=True;" : "")}");
			// Table creation runs only after the connection is open, and SaveSetting at the end
			// needs the settings table to exist, so the version is written last.
			_conn.Open();

			// Check if it's a new DB
			if (create)
			{
				// Create table structures
				var CreateCommands = new List<string>() { CreateSettingsTableCmd, CreateGroupTableCmd, CreateSeriesTableCmd, CreateChapterTableCmd, CreateThemeTableCmd, CreateFetchTableCmd, CreateAuthorTableCmd };
				foreach (var CreateCommand in CreateCommands)
				{
					using (SQLiteCommand command = new SQLiteCommand(CreateCommand, _conn))
						command.ExecuteNonQuery();
				}

				// Set version number
				SaveSetting("dbVersion", VERSION);
			}
		}

		/// <summary>
		/// Fills the chapter language column with abbreviations from a numeric langId column, for
		/// files whose chapter table still has langId; on files without it the method returns
		/// without writing anything.
		/// </summary>
		public void LanguageConvert()
		{
			var columns = GetTableInfo("chapter");
			if (!columns.ContainsKey("langId"))
				return;

			// All per-language updates share one transaction; a failing update is logged and
			// skipped so the others still run, and the commit happens after the loop. For example,
			// rows with langId 1 get language "en".
			var tx = BeginTransaction();
			using (var command = new SQLiteCommand("UPDATE chapter SET language=@language WHERE langId=@langId", _conn))
			{
				foreach (var lang in Database.LanguageIdMap.Values)
				{
					// The command object is reused, so parameters must be cleared before each
					// language's pair is added.
					command.Parameters.Clear();
					command.Parameters.AddWithValue("@language", lang.abbrev);
					command.Parameters.AddWithValue("@langId", lang.id);
					try
					{
						command.ExecuteNonQuery();
					}
					catch (Exception err)
					{
						Log.Append(RTLog.eLevel.ERROR, "  Conversion error: {0}", err.Message);
					}
				}
			}
			tx.Commit();
		}

		public void Close()
		{
			// The caches are left in place; Init would have to run again before any further query.
			_conn.Close();
			_conn.Dispose();
		}

		/// <summary>
		/// Thin wrappers so callers can group several Save calls into one commit; the caller owns
		/// the transaction and must commit or roll it back.
		/// </summary>
		public SQLiteTransaction BeginTransaction()
		{
			return _conn.BeginTransaction();
		}

		public void CommitTransaction(SQLiteTransaction tx)
		{
			tx.Commit();
		}

		public void RollbackTransaction(SQLiteTransaction tx)
		{
			tx.Rollback();
		}

		#region Table Creation Commands
		/// <summary>
		/// Created in this order by Init; a new table has to be added both here and to the list in
		/// Init.
		/// </summary>
		public const string CreateSettingsTableCmd = 
@"CREATE TABLE settings (
	key         VARCHAR UNIQUE PRIMARY KEY,
	value       VARCHAR
);";
		public const string CreateGroupTableCmd =
@"CREATE TABLE tgroup (
	id      VARCHAR UNIQUE PRIMARY KEY,
	name    VARCHAR,
	ignore  BOOL
);";
		public const string CreateSeriesTableCmd =
@"CREATE TABLE series (
	id         VARCHAR UNIQUE PRIMARY KEY,
	name       VARCHAR,
	lastUpdate VARCHAR,
	favorite   BOOL,
	forceName  VARCHAR,
	author     VARCHAR,
	artist     VARCHAR,
	image      BLOB,
	imageName  VARCHAR,
	fixedImage BOOL,
	priority   INTEGER,
	h          BOOL
);";
		/// <summary>
		/// series and tgroup reference other tables by id as text; the cast-based readers below
		/// expect text or integer values in these columns.
		/// </summary>
		public const string CreateChapterTableCmd =
@"CREATE TABLE chapter (
	series   VARCHAR REFERENCES series(id),
	id       VARCHAR UNIQUE PRIMARY KEY,
	title    VARCHAR,
	volume   VARCHAR,
	chapter  VARCHAR,
	tgroup   VARCHAR REFERENCES tgroup(id),
	language VARCHAR,
	time     VARCHAR,
	got      BOOLEAN
);";
		public const string CreateThemeTableCmd =
@"CREATE TABLE theme (
	theme     VARCHAR,
	item      VARCHAR,
	which     VARCHAR,
	colType   VARCHAR,
	color     VARCHAR
);";
		public const string CreateFetchTableCmd =
@"CREATE TABLE fetch (
	id        VARCHAR UNIQUE PRIMARY KEY,
	type      INTEGER
);";
		public const string CreateAuthorTableCmd =
@"CREATE TABLE author (
	id        VARCHAR UNIQUE PRIMARY KEY,
	name      VARCHAR,
	favorite  BOOLEAN
);";
		#endregion

		#region Belt-and-suspenders handling
		private Dictionary<string, string> GetTableInfo(string tableName)
		{
			var rv = new Dictionary<string, string>();
			try
			{
				using (var command = new SQLiteCommand("PRAGMA table_info('" + tableName.Replace("'", "''") + "')", _conn))
				{
					using (var reader = command.ExecuteReader())
					while (reader.Read())
					{
						rv[(string)reader[1]] = (string)reader[2];
					}
				}
			}
			catch (Exception) { }
			return rv;
		}
		#endregion

		#region Save/Load
		// Generic settings
		protected Dictionary<string, string> _settings = new Dictionary<string, string>();
		/// <summary>
		/// Upserts a setting: the UPDATE runs first, and the INSERT fires only when changes()
		/// reports that no row was updated, so each key ends up with exactly one row. The cache is
		/// written only after the command succeeds.
		/// </summary>
		public void SaveSetting(string key, string value)
		{
			using (var command = new SQLiteCommand(
				"UPDATE settings SET value=@value WHERE key=@key; " +
				"INSERT INTO settings ( key, value ) SELECT @key, @value " +
				"WHERE ( SELECT changes() = 0 )", _conn))
			{
				command.Parameters.AddWithValue("@key", key);
				command.Parameters.AddWithValue("@value", value);
				command.ExecuteNonQuery();
			}
			_settings[key] = value;
		}

		/// <summary>
		/// Reads a setting through the cache. On a miss, a null stored value or a missing row gives
		/// defValue, and that default is also cached, so a later call for the same key returns the
		/// first default even if it passes another one.
		/// </summary>
		public string GetSetting(string key, string defValue)
		{
			if (_settings.TryGetValue(key, out string rv))
				return rv;

			using (var command = new SQLiteCommand($"SELECT value FROM settings WHERE key=@key", _conn))
			{
				command.Parameters.AddWithValue("@key", key);
				rv = defValue;
				using (var reader = command.ExecuteReader())
				if (reader.HasRows)
				{
					reader.Read();
					if (reader[0] != DBNull.Value)
						rv = (string)reader[0];
				}
				_settings[key] = rv;
			}
			return rv;
		}

		// Groups
		protected Dictionary<string, Group> _groups = new Dictionary<string, Group>();
		/// <summary>
		/// Same update-then-insert upsert as SaveSetting, keyed on group id; the caller's Group
		/// instance becomes the cached one.
		/// </summary>
		public void SaveGroup(Group group)
		{
			using (var command = new SQLiteCommand(
				"UPDATE tgroup SET name=@name, ignore=@ignore WHERE id=@id; " +
				"INSERT INTO tgroup ( id, name, ignore ) SELECT @id, @name, @ignore " +
				"WHERE ( SELECT changes() = 0 )", _conn))
			{
				command.Parameters.AddWithValue("@id", group.id);
				command.Parameters.AddWithValue("@name", group.name);
				command.Parameters.AddWithValue("@ignore", group.ignore);
				command.ExecuteNonQuery();
			}
			_groups[group.id] = group;
		}

		/// <summary>
		/// Returns null both when no row exists and when the row has a null name or ignore flag;
		/// neither null case is cached, so such ids are queried again on each call.
		/// </summary>
		public Group GetGroup(string id)
		{
			if (_groups.TryGetValue(id, out Group rv))
				return rv;

			using (var command = new SQLiteCommand($"SELECT name, ignore FROM tgroup WHERE id=@id", _conn))
			{
				command.Parameters.AddWithValue("@id", id);
				using (var reader = command.ExecuteReader())
				if (reader.HasRows)
				{
					reader.Read();
					if (reader[0] == DBNull.Value || reader[1] == DBNull.Value)
						return null;
					rv = new Group { id = id, name = (string)reader[0], ignore = (bool)reader[1] };
					_groups[id] = rv;
					return rv;
				}
			}
			return null;
		}

		/// <summary>
		/// Errors from the delete are swallowed, and the cache is not touched, so a cached Group
		/// with this id is still returned by GetGroup afterwards.
		/// </summary>
		public void DeleteGroup(string id)
		{
			using (var command = new SQLiteCommand($"DELETE FROM tgroup WHERE id=@id", _conn))
			{
				command.Parameters.AddWithValue("@id", id);
				try
				{
					command.ExecuteNonQuery();
				}
				catch { }
			}
		}

		/// <summary>
		/// Lists every group, preferring cached instances over row values so callers share objects
		/// with GetGroup; rows with a null ignore flag or name are deleted from the table while the
		/// reader walks it and are left out of the result.
		/// </summary>
		public List<Group> GetAllGroups()
		{
			List<Group> rv = new List<Group>();
			using (SQLiteCommand command = new SQLiteCommand($"SELECT id, ignore, name FROM tgroup", _conn))
			{
				using (var reader = command.ExecuteReader())
				while (reader.Read())
				{
					// An id stored as an INTEGER comes back as long and is turned into its decimal
					// text, matching the string keys used by the cache.
					string id = reader[0] is long ? ((long)reader[0]).ToString() : (string)reader[0];
					Group group;
					if (reader[1] == DBNull.Value || reader[2] == DBNull.Value)
					{
						DeleteGroup(id);
						continue;
					}
					if (!_groups.TryGetValue(id, out group))
					{
						group = new Group { id = id, ignore = (bool)reader[1], name = (string)reader[2] };
						_groups[group.id] = group;
					}
					rv.Add(group);
				}
			}
			return rv;
		}

		// Authors
		protected Dictionary<string, Author> _authors = new Dictionary<string, Author>();
		/// <summary>
		/// Same update-then-insert upsert as SaveGroup, keyed on author id, followed by a cache
		/// write.
		/// </summary>
		public void SaveAuthor(Author author)
		{
			using (var command = new SQLiteCommand(
				"UPDATE author SET name=@name, favorite=@favorite WHERE id=@id; " +
				"INSERT INTO author ( id, name, favorite ) SELECT @id, @name, @favorite " +
				"WHERE ( SELECT changes() = 0 )", _conn))
			{
				command.Parameters.AddWithValue("@id", author.id);
				command.Parameters.AddWithValue("@name", author.name);
				command.Parameters.AddWithValue("@favorite", author.favorite);
				command.ExecuteNonQuery();
			}
			_authors[author.id] = author;
		}

		/// <summary>
		/// Like GetGroup: null for a missing row or for a null name or favourite flag, and only
		/// found rows are cached.
		/// </summary>
		public Author GetAuthor(string id)
		{
			if (_authors.TryGetValue(id, out Author rv))
				return rv;

			using (var command = new SQLiteCommand($"SELECT name, favorite FROM author WHERE id=@id", _conn))
			{
				command.Parameters.AddWithValue("@id", id);
				using (var reader = command.ExecuteReader())
				if (reader.HasRows)
				{
					reader.Read();
					if (reader[0] == DBNull.Value || reader[1] == DBNull.Value)
						return null;
					rv = new Author { id = id, name = (string)reader[0], favorite = (bool)reader[1] };
					_authors[id] = rv;
					return rv;
				}
			}
			return null;
		}

		/// <summary>
		/// Builds a display string from author ids, one entry per id in the given order; an id with
		/// no usable row and an author whose name already equals Global.UNKNOWN both show as
		/// Global.UNKNOWN. For ids ["7","9"] where only "7" exists and is named "Ann", the result
		/// is "Ann, " followed by Global.UNKNOWN; an empty list gives "".
		/// </summary>
		public string AuthorsToNames(List<string> ids)
		{
			List<string> names = new List<string>();
			foreach (var id in ids)
			{
				Author author = GetAuthor(id);
				if (author == null || author.name == Global.UNKNOWN)
				{
					names.Add(Global.UNKNOWN);
					continue;
				}
				names.Add(author.name);
			}
			return string.Join(", ", names);
		}

		/// <summary>
		/// Errors are swallowed and the author cache keeps any entry for this id.
		/// </summary>
		public void DeleteAuthor(string id)
		{
			using (var command = new SQLiteCommand($"DELETE FROM author WHERE id=@id", _conn))
			{
				command.Parameters.AddWithValue("@id", id);
				try
				{
					command.ExecuteNonQuery();
				}
				catch { }
			}
		}

		/// <summary>
		/// Lists every author, reusing cached instances where present and caching the rest; unlike
		/// GetAllGroups it does not check for null name or favourite values.
		/// </summary>
		public List<Author> GetAllAuthors()
		{
			List<Author> rv = new List<Author>();
			using (SQLiteCommand command = new SQLiteCommand($"SELECT id, name, favorite FROM author", _conn))
			{
				using (var reader = command.ExecuteReader())
				while (reader.Read())
				{
					string id = reader[0] is long ? ((long)reader[0]).ToString() : (string)reader[0];
					if (!_authors.TryGetValue(id, out Author author))
					{
						author = new Author { id = id, name = (string)reader[1], favorite = (bool)reader[2] };
						_authors[author.id] = author;
					}
					rv.Add(author);
				}
			}
			return rv;
		}

		// Series
		protected Dictionary<string, Series> _series = new Dictionary<string, Series>();
		/// <summary>
		/// Upserts every series column except image, which only SaveSeriesImage writes, so saving a
		/// series keeps its stored cover bytes.
		/// </summary>
		public void SaveSeries(Series series)
		{
			using (var command = new SQLiteCommand(
				"UPDATE series SET name=@name, lastUpdate=@lastUpdate, favorite=@favorite, forceName=@forceName, author=@author, artist=@artist, imageName=@imageName, fixedImage=@fixedImage, priority=@priority, h=@h WHERE id=@id; " +
				"INSERT INTO series ( id, name, lastUpdate, favorite, forceName, author, artist, imageName, fixedImage, priority, h ) SELECT @id, @name, @lastUpdate, @favorite, @forceName, @author, @artist, @imageName, @fixedImage, @priority, @h " +
				"WHERE ( SELECT changes() = 0 )", _conn))
			{
				command.Parameters.AddWithValue("@id", series.id);
				command.Parameters.AddWithValue("@name", series.name);
				// Stored as UTC text in TimeFormat; DateTimeParse reads it back.
				command.Parameters.AddWithValue("@lastUpdate", series.lastUpdate.ToUniversalTime().ToString(TimeFormat));
				command.Parameters.AddWithValue("@favorite", series.favorite);
				command.Parameters.AddWithValue("@forceName", series.forceName);
				// Ids are joined with "," and split again on Global.commaChar with empty entries
				// dropped, so an empty list is stored as "" and read back as an empty list.
				command.Parameters.AddWithValue("@author", string.Join(",", series.authors));
				command.Parameters.AddWithValue("@artist", string.Join(",", series.artists));
				command.Parameters.AddWithValue("@imageName", series.imageId);
				command.Parameters.AddWithValue("@fixedImage", series.fixedImage);
				command.Parameters.AddWithValue("@priority", series.priority);
				command.Parameters.AddWithValue("@h", series.h);
				command.ExecuteNonQuery();
			}
			_series[series.id] = series;
		}

		// This deliberately doesn't save it in-memory
		public void SaveSeriesImage(string id, byte[] image)
		{
			// Only updates an existing row, so the series must have been saved first; for an
			// unknown id no row changes and nothing is reported.
			using (var command = new SQLiteCommand(
				"UPDATE series SET image=@image WHERE id=@id", _conn))
			{
				command.Parameters.AddWithValue("@id", id);
				command.Parameters.AddWithValue("@image", image);
				command.ExecuteNonQuery();
			}
		}

		/// <summary>
		/// Builds a Series from a row whose columns follow the SELECT lists used by GetSeries,
		/// GetSeriesByName and seriesSelect: id, name, lastUpdate, favorite, forceName, author,
		/// artist, imageName, priority, h, fixedImage. That order differs from the table's declared
		/// order, so the indexes here must change together with those lists. Null columns get
		/// defaults: name "???", favorite true, priority 0, h and fixedImage false, lists empty.
		/// </summary>
		private Series _seriesReadCommon(SQLiteDataReader reader)
		{
			return new Series
			{
				id   = reader[0] is long ? ((long)reader[0]).ToString() : (string)reader[0],
				name = reader[1] == DBNull.Value ? "???" : (string)reader[1],
				lastUpdate = reader[2] == DBNull.Value ? Global.NoTime : DateTimeParse((string)reader[2]),
				favorite = reader[3] == DBNull.Value ? true : (bool)reader[3],
				forceName = reader[4] == DBNull.Value ? null : (string)reader[4],
				authors = reader[5] == DBNull.Value ? new List<string> {} : ((string)reader[5]).Split(Global.commaChar, StringSplitOptions.RemoveEmptyEntries).ToList(),
				artists = reader[6] == DBNull.Value ? new List<string> {} : ((string)reader[6]).Split(Global.commaChar, StringSplitOptions.RemoveEmptyEntries).ToList(),
				imageId = reader[7] == DBNull.Value ? null : (string)reader[7],
				priority = reader[8] == DBNull.Value ? 0 : (int)(long)reader[8],
				h = reader[9] == DBNull.Value ? false : (bool)reader[9],
				fixedImage = reader[10] == DBNull.Value ? false : (bool)reader[10],
			};
		}

		/// <summary>
		/// Cache first, then a single-row query; a missing id returns null and is not cached.
		/// </summary>
		public Series GetSeries(string id)
		{
			if (_series.TryGetValue(id, out Series rv))
				return rv;

			using (var command = new SQLiteCommand(
				"SELECT id, name, lastUpdate, favorite, forceName, author, artist, imageName, priority, h, fixedImage FROM series WHERE id=@id", _conn))
			{
				command.Parameters.AddWithValue("@id", id);
				using (var reader = command.ExecuteReader())
				if (reader.HasRows)
				{
					reader.Read();
					rv = _seriesReadCommon(reader);
					_series[id] = rv;
					return rv;
				}
			}
			return null;
		}

		/// <summary>
		/// Matches the name case-insensitively and uses only the first row found. It always builds
		/// a new object and stores it in the cache, replacing any instance already cached for that
		/// id.
		/// </summary>
		public Series GetSeriesByName(string name)
		{
			using (var command = new SQLiteCommand(
				"SELECT id, name, lastUpdate, favorite, forceName, author, artist, imageName, priority, h, fixedImage FROM series WHERE name=@name COLLATE NOCASE", _conn))
			{
				command.Parameters.AddWithValue("@name", name);
				using (var reader = command.ExecuteReader())
				if (reader.HasRows)
				{
					reader.Read();
					Series rv = _seriesReadCommon(reader);
					_series[rv.id] = rv;
					return rv;
				}
			}
			return null;
		}

		/// <summary>
		/// Reads the cover bytes straight from the database on every call, because they are never
		/// kept in the series cache; null for a missing row or an empty image column.
		/// </summary>
		public byte[] GetSeriesImage(string id)
		{
			using (SQLiteCommand command = new SQLiteCommand("SELECT image FROM series WHERE id=@id", _conn))
			{
				command.Parameters.AddWithValue("@id", id);
				using (var reader = command.ExecuteReader())
				{
					if (reader.Read())
						return reader[0] == DBNull.Value ? null : (byte[])reader[0];
				}
			}
			return null;
		}

		/// <summary>
		/// The trailing space lets a WHERE clause such as ssNoAuthorNoArtist be appended directly.
		/// </summary>
		const string seriesSelect = "SELECT id, name, lastUpdate, favorite, forceName, author, artist, imageName, priority, h, fixedImage FROM series ";
		const string ssNoAuthorNoArtist = "WHERE author IS null OR artist IS null ";
		/// <summary>
		/// Runs a series query whose columns match _seriesReadCommon and returns one object per
		/// row, reusing cached instances so the lists share objects with GetSeries.
		/// </summary>
		private List<Series> _GetAllSeriesCommon(string query)
		{
			List<Series> rv = new List<Series>();
			using (SQLiteCommand command = new SQLiteCommand(query, _conn))
			{
				using (var reader = command.ExecuteReader())
				{
					while (reader.Read())
					{
						string id = reader[0] is long ? ((long)reader[0]).ToString() : (string)reader[0];
						if (!_series.TryGetValue(id, out Series series))
						{
							series = _seriesReadCommon(reader);
							_series[series.id] = series;
						}
						rv.Add(series);
					}
				}
			}
			return rv;
		}

		public List<Series> GetAllSeries()
		{
			return _GetAllSeriesCommon(seriesSelect);
		}

		/// <summary>
		/// Selects series whose author or artist column is null; a series saved with empty lists
		/// stores "" and so is not matched.
		/// </summary>
		public List<Series> GetAllSeriesWithNoAuthorOrArtist()
		{
			return _GetAllSeriesCommon(seriesSelect + ssNoAuthorNoArtist);
		}

		// Chapters
		protected Dictionary<string, Chapter> _chapters = new Dictionary<string, Chapter>();

		/// <summary>
		/// Same upsert pattern as SaveSeries; a null title or volume is stored as "", while other
		/// fields are bound as given.
		/// </summary>
		public void SaveChapter(Chapter chapter)
		{
			using (var command = new SQLiteCommand(
				"UPDATE chapter SET series=@series, title=@title, volume=@volume, chapter=@chapter, tgroup=@group, language=@language, got=@got, time=@time WHERE id=@id; " +
				"INSERT INTO chapter ( id, series, title, volume, chapter, tgroup, language, got, time ) SELECT @id, @series, @title, @volume, @chapter, @group, @language, @got, @time " +
				"WHERE ( SELECT changes() = 0 )", _conn))
			{
				command.Parameters.AddWithValue("@id", chapter.id);
				command.Parameters.AddWithValue("@series", chapter.series);
				command.Parameters.AddWithValue("@title", chapter.title ?? "");
				command.Parameters.AddWithValue("@volume", chapter.volume ?? "");
				command.Parameters.AddWithValue("@chapter", chapter.chapter);
				command.Parameters.AddWithValue("@group", chapter.group);
				command.Parameters.AddWithValue("@language", chapter.language);
				command.Parameters.AddWithValue("@got", chapter.got);
				// Converted to UTC before formatting, like series lastUpdate.
				command.Parameters.AddWithValue("@time", chapter.time.ToUniversalTime().ToString(TimeFormat));
				command.ExecuteNonQuery();
			}
			_chapters[chapter.id] = chapter;
		}

		/// <summary>
		/// Cache first, then the row; title, volume, chapter and language default to "", got to
		/// false and time to Global.NoTime when null. The series and group columns are cast to
		/// string directly.
		/// </summary>
		public Chapter GetChapter(string id)
		{
			if (_chapters.TryGetValue(id, out Chapter rv))
				return rv;

			using (var command = new SQLiteCommand("SELECT series, title, volume, chapter, tgroup, language, got, time FROM chapter WHERE id=@id", _conn))
			{
				command.Parameters.AddWithValue("@id", id);
				using (var reader = command.ExecuteReader())
				if (reader.HasRows)
				{
					reader.Read();
					rv = new Chapter
					{
						id = id,
						series = (string)reader[0],
						title = reader[1] == DBNull.Value ? "" : (string)reader[1],
						volume = reader[2] == DBNull.Value ? "" : (string)reader[2],
						chapter = reader[3] == DBNull.Value ? "" : (string)reader[3],
						group = (string)reader[4],
						language = reader[5] == DBNull.Value ? "" : (string)reader[5],
						got = reader[6] == DBNull.Value ? false : (bool)reader[6],
						time = reader[7] == DBNull.Value ? Global.NoTime : DateTimeParse((string)reader[7]),
					};
					_chapters[id] = rv;
					return rv;
				}
			}
			return null;
		}

		/// <summary>
		/// Returns every chapter row for a series, reusing cached chapters and caching new ones;
		/// the series field is filled from the argument rather than read back. A group stored as an
		/// integer is turned into its decimal text.
		/// </summary>
		public List<Chapter> GetAllChaptersForSeries(string seriesId)
		{
			List<Chapter> rv = new List<Chapter>();
			using (SQLiteCommand command = new SQLiteCommand("SELECT id, title, volume, chapter, tgroup, language, got, time FROM chapter WHERE series=@series", _conn))
			{
				command.Parameters.AddWithValue("@series", seriesId);
				using (var reader = command.ExecuteReader())
				while (reader.Read())
				{
					string id = reader[0] is long ? ((long)reader[0]).ToString() : (string)reader[0];
					if (!_chapters.TryGetValue(id, out Chapter chapter))
					{
						chapter = new Chapter
						{
							id = id,
							title = reader[1] == DBNull.Value ? "" : (string)reader[1],
							volume = reader[2] == DBNull.Value ? "" : (string)reader[2],
							series = seriesId,
							chapter = reader[3] == DBNull.Value ? "" : (string)reader[3],
							group = reader[4] is long ? ((long)reader[4]).ToString() : (string)reader[4],
							language = reader[5] == DBNull.Value ? "" : (string)reader[5],
							got = reader[6] == DBNull.Value ? false : (bool)reader[6],
							time = reader[7] == DBNull.Value ? Global.NoTime : DateTimeParse((string)reader[7]),
						};
						_chapters[chapter.id] = chapter;
					}
					rv.Add(chapter);
				}
			}
			return rv;
		}

		/// <summary>
		/// Removes the cache entry before the row, so a later GetChapter goes to the database and
		/// finds nothing.
		/// </summary>
		public void DeleteChapter(string chapterId)
		{
			if (_chapters.ContainsKey(chapterId))
				_chapters.Remove(chapterId);
			using (var command = new SQLiteCommand($"DELETE FROM chapter WHERE id=@id", _conn))
			{
				command.Parameters.AddWithValue("@id", chapterId);
				command.ExecuteNonQuery();
			}
		}

		/// <summary>
		/// DISTINCT makes each theme name appear once, however many item rows it has.
		/// </summary>
		public List<string> GetAllThemeNames()
		{
			List<string> rv = new List<string>();
			using (SQLiteCommand command = new SQLiteCommand("SELECT DISTINCT theme FROM theme", _conn))
			{
				using (var reader = command.ExecuteReader())
				while (reader.Read())
					rv.Add((string)reader[0]);
			}
			return rv;
		}

		/// <summary>
		/// Returns all item rows for one theme; an unknown name gives an empty list.
		/// </summary>
		public List<ThemeItem> GetThemeItems(string name)
		{
			List<ThemeItem> rv = new List<ThemeItem>();
			using (SQLiteCommand command = new SQLiteCommand("SELECT item, which, colType, color FROM theme WHERE theme=@name", _conn))
			{
				command.Parameters.AddWithValue("@name", name);
				using (var reader = command.ExecuteReader())
				while (reader.Read())
				{
					rv.Add( new ThemeItem { item = (string)reader[0], fgbg = (string)reader[1], colType = (string)reader[2], color = (string)reader[3] });
				}
			}
			return rv;
		}

		/// <summary>
		/// Appends rows only: existing rows for this theme are not removed first, so saving the
		/// same theme twice duplicates its items unless DeleteTheme runs before it. All inserts
		/// share one transaction, and an exception before Commit leaves the using block to dispose
		/// the transaction, which rolls back the partial batch.
		/// </summary>
		public void SaveThemeItems(string name, List<ThemeItem> items)
		{
			using (SQLiteCommand command = new SQLiteCommand("INSERT INTO theme ( theme, item, which, colType, color ) VALUES ( @theme, @item, @which, @colType, @color )", _conn))
			{
				using (var tx = BeginTransaction())
				{
					foreach (var item in items)
					{
						command.Parameters.Clear();
						command.Parameters.AddWithValue("@theme", name);
						command.Parameters.AddWithValue("@item", item.item);
						command.Parameters.AddWithValue("@which", item.fgbg);
						command.Parameters.AddWithValue("@colType", item.colType);
						command.Parameters.AddWithValue("@color", item.color);
						command.ExecuteNonQuery();
					}
					tx.Commit();
				}
			}
		}

		/// <summary>
		/// Renaming onto a name that already has rows merges both sets of items under the new name.
		/// </summary>
		public void RenameTheme(string oldName, string newName)
		{
			using (SQLiteCommand command = new SQLiteCommand("UPDATE theme SET theme=@newName WHERE theme=@oldName", _conn))
			{
				command.Parameters.AddWithValue("@oldName", oldName);
				command.Parameters.AddWithValue("@newName", newName);
				command.ExecuteNonQuery();
			}
		}

		/// <summary>
		/// Errors are swallowed, so the call never throws.
		/// </summary>
		public void DeleteTheme(string name)
		{
			try
			{
				using (SQLiteCommand command = new SQLiteCommand("DELETE FROM theme WHERE theme=@name", _conn))
				{
					command.Parameters.AddWithValue("@name", name);
					command.ExecuteNonQuery();
				}
			}
			catch (Exception) { }
		}

		/// <summary>
		/// Queues an id for fetching; INSERT OR IGNORE plus the primary key on id means a repeated
		/// id keeps its first type and is not added again.
		/// </summary>
		public void AddFetchItem(string id, eFetchType type)
		{
			using (SQLiteCommand command = new SQLiteCommand("INSERT OR IGNORE INTO fetch ( id, type ) VALUES ( @id, @type )", _conn))
			{
				command.Parameters.AddWithValue("@id", id);
				command.Parameters.AddWithValue("@type", (int)type);
				command.ExecuteNonQuery();
			}
		}

		/// <summary>
		/// SQLite returns the INTEGER type column as long, so it is narrowed to int before becoming
		/// an eFetchType.
		/// </summary>
		public List<(string id, eFetchType type)> GetAllFetchItems()
		{
			List<(string id, eFetchType type)> rv = new List<(string, eFetchType)>();
			using (SQLiteCommand command = new SQLiteCommand("SELECT id, type FROM fetch", _conn))
			{
				using (var reader = command.ExecuteReader())
				while (reader.Read())
				{
					rv.Add(((string)reader[0], (eFetchType)(int)(long)reader[1]));
				}
			}
			return rv;
		}

		public void RemoveFetchItems(List<string> ids)
		{
			var names = ids.Select((id, i) => "@id" + i).ToList();
			string list = "(" + string.Join(",", names) + ")";
			using (SQLiteCommand command = new SQLiteCommand("DELETE FROM fetch WHERE id IN " + list, _conn))
			{
				for (int i = 0; i < ids.Count; i++)
					command.Parameters.AddWithValue(names[i], ids[i]);
				command.ExecuteNonQuery();
			}
		}
		#endregion

		#region Debug
		/// <summary>
		/// Rebuilds the database file through DebugCmd, so any error is silently ignored.
		/// </summary>
		public void Vacuum()
		{
			DebugCmd("vacuum");
		}

		/// <summary>
		/// Runs arbitrary SQL text with no parameters or results and discards any exception, so the
		/// caller cannot tell whether it worked.
		/// </summary>
		public void DebugCmd(string sql)
		{
			using (SQLiteCommand command = new SQLiteCommand(sql, _conn))
			{
				try
				{
					command.ExecuteNonQuery();
				}
				catch(Exception) { }
			}
		}

		#endregion
	}
}
