/*
 * Moves reading history, bookmarks and chapter data between this program and the reader app on the
 * device. It does this in two ways. LReader packs requests with ByteWriter, sends them through
 * Device.Instance.Command.Invoke under a Function code and parses any reply with ByteReader.
 * SqliteLReader copies the app's SQLite database to the temp folder, queries or edits it there,
 * and for writes copies it back. AutoStart keeps a list in step with the string values of a
 * registry key under HKLM, and every change goes to both.
 */
using System;
using System.IO;
using System.Text;
using System.Web;
using System.Security.Cryptography;
using System.Runtime.InteropServices;
using System.Collections.Generic;
using System.Data.SQLite;
namespace WindowsMobile
{
    public class LReader
    {
        /// <summary>
        /// 批量添加书签
        /// </summary>
        public static void AddBookMark( List<BookMark> addList)
        {
            // Buffer layout: the value 2, then the mark count, then for each mark its book name,
            // chapter, offset and mark name. AddHistory sends 1 under the same ReaderWork
            // function, so the leading value tells the two requests apart. The field order must
            // match what the device reads.
            ByteWriter wBuf = new ByteWriter();
            wBuf.Write(2);
            wBuf.Write(addList.Count);
            for (int i = 0; i < addList.Count; i++)
            {
                BookMark item = addList[i];
                wBuf.Write(item.BookName);
                wBuf.Write(item.Chapter);
                wBuf.Write(item.Offset);
                wBuf.Write(item.MarkName);
            }
            // Any reply is dropped, so the caller learns nothing of the result.
            Device.Instance.Command.Invoke(Function.ReaderWork,wBuf.Buffer);
        }
        /// <summary>
        /// 添加单个书签
        /// </summary>
        public static void AddBookMark(BookMark bookMark)
        {
            // A single mark is sent as a batch of one, so the count written is 1.
            List<BookMark> addList = new List<BookMark>();
            addList.Add(bookMark);
            AddBookMark(addList);
        }

        //批量添加AutoBookMark章节信息
        public static void AddChapInfo(string file, List<ChapInfo> addList)
        {
            // Layout: the file name, the count, then a chapter and offset pair for each entry.
            ByteWriter wBuf = new ByteWriter();
            wBuf.Write(file);
            wBuf.Write(addList.Count);
            for (int i = 0; i < addList.Count; i++)
            {
                ChapInfo item = addList[i];
                wBuf.Write(item.Chapter);
                wBuf.Write(item.offset);
            }
            Device.Instance.Command.Invoke(Function.AddAutomateBooKMark, wBuf.Buffer);
        }
        /// <summary>
        /// 批量添加阅读历史
        /// </summary>
        public static StringCollection AddHistory(List<ReaderHistoryItem> addList)
        {
            StringCollection returnStr = new StringCollection();
            // Layout: 1, then for each item its path, chapter, offset, comment and time. Unlike
            // AddBookMark, no count comes before the records.
            ByteWriter wBuf = new ByteWriter();
            wBuf.Write(1);
            foreach (ReaderHistoryItem item in addList)
            {
                wBuf.Write(item.FileFullPath);
                wBuf.Write(item.Chapter);
                wBuf.Write(item.Offset);
                wBuf.Write(item.Comment);
                wBuf.Write(item.DateTime);
            }
            byte[] buf = Device.Instance.Command.Invoke(Function.ReaderWork, wBuf.Buffer);
            // The reply is read as strings placed back to back until the buffer ends. A null or
            // empty reply gives an empty collection.
            if(buf!=null&&buf.Length>0)
            {
                ByteReader rBuf = new ByteReader(ref buf);
                while (!rBuf.IsEnd)
                {
                    returnStr.Add(rBuf.ReadString());
                }
            }
            return returnStr;
        }
        /// <summary>
        /// 添加阅读历史
        /// </summary>
        public static bool AddHistory(ReaderHistoryItem add)
        {
            List<ReaderHistoryItem> addList = new List<ReaderHistoryItem>();
            addList.Add(add);
            // True only when the reply holds exactly one string.
            return AddHistory(addList).Count == 1;
        }

        /// <summary>
        /// 获取阅读历史
        /// </summary>
        public static List<ReaderHistoryItem> GetHistory()
        {
            List<ReaderHistoryItem> itemList = new List<ReaderHistoryItem>();
            // No payload is sent. Each reply record reads as path, offset, chapter, time string,
            // comment, mark count, then chapter, offset and name for each mark. Offset comes
            // before chapter here, the reverse of the write order.
            byte[] buf = Device.Instance.Command.Invoke( Function.FindReaderHistory, null);
            if(buf!=null && buf.Length>0)
            {
                ByteReader rBuf = new ByteReader(ref buf);
                while(!rBuf.IsEnd)
                {
                    ReaderHistoryItem item = new ReaderHistoryItem();
                    item.FileFullPath = rBuf.ReadString();
                    item.Offset = rBuf.ReadInt32();
                    item.Chapter =rBuf.ReadInt32();
                    // The time arrives as text. Text that Convert.ToDateTime cannot parse throws
                    // FormatException and ends the whole read.
                    item.DateTime = Convert.ToDateTime(rBuf.ReadString());
                    item.Comment = rBuf.ReadString();
                    int bookMarkCount = rBuf.ReadInt32();
                    for (int i = 0; i < bookMarkCount; i++)
                    {
                        // Marks parsed here carry no BookName. They belong to the history item
                        // that holds them.
                        BookMark mark = new BookMark();
                        mark.Chapter =rBuf.ReadInt32();
                        mark.Offset =rBuf.ReadInt32();
                        mark.MarkName = rBuf.ReadString();
                        item.bookMarkList.Add(mark);
                    }
                    itemList.Add(item);
                }
            }
            return itemList;
        }
        /// <summary>
        /// 获取L Reader的版本信息
        /// </summary>
        public static double LReaderVersion()
        {
            string strVer;
            // Scans every value under the install key and picks the one whose name matches
            // "version" in any case. The data is decoded as UTF-16, so "1.5" gives 1.5, and
            // non-numeric text throws FormatException.
            RegistryKey rkAppInstall = new RegistryKey(Registry.LocalMachine,"\\Security\\AppInstall\\L Reader\\", RegistryType.Value);
            foreach (KeyValuePair<string, ValueItem> item in rkAppInstall.ValueCollection)
            {
                if(item.Key.ToLower() == "version")
                {
                    // The string data may end in its null terminator, and the version is read the
                    // same way on every machine, whatever its decimal separator.
                    strVer = UnicodeEncoding.Unicode.GetString(item.Value.ValueData).TrimEnd('\0').Trim();
                    if (!string.IsNullOrEmpty(strVer))
                        return Convert.ToDouble(strVer, System.Globalization.CultureInfo.InvariantCulture);
                }
            }
            // 0 means no version value was found or its text was empty.
            return 0;
        }
    }
    public class AutoStart : System.Collections.CollectionBase
    {
        private String mkey;

        /// <summary>
        /// Loads each value's data into the list. If the key is missing, OpenSubKey returns null
        /// and the exception is caught, leaving the list empty. A value that is not a string stops
        /// the load part way, keeping the entries read so far.
        /// </summary>
        internal AutoStart(String RegKey)
        {
            mkey = RegKey;

            string[] curvals = null;

            try
            {
                Microsoft.Win32.RegistryKey msreg = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(mkey);

                // curvals is only used for its length, which bounds the loop to the key's value
                // count.
                curvals = new string[msreg.ValueCount];

                string[] valnames = msreg.GetValueNames();

                for (int count = 0; count < curvals.Length; count++)
                    List.Add((string)msreg.GetValue(valnames[count]));

                msreg.Close();
            }
            catch (Exception)
            {
                return;
            }
        }

        /// <summary>
        /// Each path is stored under a new GUID value name, so adding the same path twice makes two
        /// registry values.
        /// </summary>
        public void Add(string AppPath)
        {
            Microsoft.Win32.RegistryKey msreg = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(mkey, true);
            msreg.SetValue(System.Guid.NewGuid().ToString(), AppPath);
            msreg.Close();
            List.Add(AppPath);
        }

        public void Clear()
        {
            // Deletes every value under the key, including ones this class did not add.
            Microsoft.Win32.RegistryKey msreg = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(mkey, true);
            string[] valnames = msreg.GetValueNames();
            for (int count = 0; count < valnames.Length; count++)
            {
                msreg.DeleteValue(valnames[count], false);
            }
            msreg.Close();
            List.Clear();
        }

        public void Remove(string AppPath)
        {
            // Registry data is matched case-insensitively, and only the first matching value is
            // deleted. The list removal afterwards uses ordinary string equality.
            Microsoft.Win32.RegistryKey msreg = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(mkey, true);
            string[] valnames = msreg.GetValueNames();
            for (int count = 0; count < valnames.Length; count++)
            {
                if (String.Compare((string)msreg.GetValue(valnames[count]), AppPath, true) == 0)
                {
                    msreg.DeleteValue(valnames[count], false);
                    break;
                }
            }
            msreg.Close();
            List.Remove(AppPath);
        }

        public void RemoveAt(int Index)
        {
            // The path is read from the list first, so a bad index throws before the registry is
            // touched.
            string AppPath = (string)List[Index];
            Microsoft.Win32.RegistryKey msreg = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(mkey, true);
            string[] valnames = msreg.GetValueNames();
            for (int count = 0; count < valnames.Length; count++)
            {
                if (String.Compare((string)msreg.GetValue(valnames[count]), AppPath, true) == 0)
                {
                    msreg.DeleteValue(valnames[count], false);
                    break;
                }
            }
            msreg.Close();
            List.RemoveAt(Index);
        }

        public string this[int index]
        {
            get { return (string)List[index]; }
        }
    }
    /// <summary>
    /// 用SQLITE数据库的方式来操作L Reader的数据
    /// </summary>
    public class SqliteLReader
    {
        /// <summary>
        /// 批量添加阅读历史
        /// </summary>
        public static StringCollection AddHistory(List<ReaderHistoryItem> addList)
        {
            // Works on a copy of the database. If the database is absent or cannot be copied,
            // nothing changes and an empty collection returns. The returned collection is never
            // filled here.
            StringCollection returnStr = new StringCollection();

            string strDatabaseName = "\\Application Data\\l Reader\\LReader.dat";

            if (FileDevice.Exists(strDatabaseName))
            {
                // The temp path is the temp folder plus the database's file name. GetHistory uses
                // the same path, so the two must not run at once. A leftover copy is deleted first
                // so the copy from the device starts from nothing.
                string tempFileName = System.IO.Path.GetTempPath()+System.IO.Path.GetFileName(strDatabaseName);
                if (System.IO.File.Exists(tempFileName))
                    System.IO.File.Delete(tempFileName);

                FileHelper dbFile = new FileHelper();
                if (!dbFile.CopyFromDevice( strDatabaseName, tempFileName))
                    return returnStr;
                SQLiteConnection conn = null;
                try
                {
                    conn = SQLiteClass.GetSQLiteConnection(string.Format("Data Source={0};", tempFileName));
                    if (conn.State != System.Data.ConnectionState.Open)
                        conn.Open();

                    string strBookmark, strSql;
                    foreach (ReaderHistoryItem item in addList)
                    {
                        strBookmark = BookMarkToString(item);
                        // Every item becomes a new row with IsDelFromReadHistory 0, so GetHistory
                        // will list it. Existing rows for the same file are left as they are.
                        strSql = "insert into ReadHistory(FileName, ChapterIndex, Offset, MarkCount,BookMark,IsDelFromReadHistory,LastReadTime) values (@FileName, @ChapterIndex, @Offset, @MarkCount, @BookMark, 0, @LastReadTime)";
                        using (SQLiteCommand cmd = new SQLiteCommand(strSql, conn))
                        {
                            cmd.Parameters.AddWithValue("@FileName", item.FileFullPath);
                            cmd.Parameters.AddWithValue("@ChapterIndex", item.Chapter);
                            cmd.Parameters.AddWithValue("@Offset", item.Offset);
                            // The comment line that BookMarkToString writes counts as a mark, as
                            // GetBookMark expects.
                            cmd.Parameters.AddWithValue("@MarkCount", item.bookMarkList.Count + (string.IsNullOrEmpty(item.Comment) ? 0 : 1));
                            cmd.Parameters.AddWithValue("@BookMark", strBookmark);
                            // The time is stored as text, which GetHistory reads back with
                            // Convert.ToDateTime.
                            cmd.Parameters.AddWithValue("@LastReadTime", item.DateTime.ToString("yyyy-MM-dd HH:mm:ss"));
                            cmd.ExecuteNonQuery();
                        }
                    }
                    // The connection is closed before the file goes back, so the copy is complete
                    // and not held open.
                    conn.Close();
                    if (FileDevice.Exists(strDatabaseName))
                        FileDevice.Delete(strDatabaseName);
                    // The device copy is already deleted, so a failed copy back is an error; the
                    // edited database is still in the temp file.
                    if (!dbFile.CopyToDevice( tempFileName, strDatabaseName))
                        throw new IOException("The reading history could not be copied back to the device. It is kept in " + tempFileName);
                }
                catch 
                {
                    // The temp file is released, and the error reaches the caller.
                    if (conn != null)
                        conn.Close();
                    throw;
                }

            }
            return returnStr;
        }

        /// <summary>
        /// Builds the BookMark column text. An optional comment line "0X0 0 text" comes first, then
        /// one "chapter offset name" line for each mark, each ending in CRLF. CRLF inside text
        /// becomes "\t\n\r\t" so a record never spans lines, and GetBookMark reverses this. For
        /// example, comment "a\r\nb" and a mark with chapter 3, offset 120 and name "x" give "0X0 0
        /// a\t\n\r\tb\r\n3 120 x\r\n".
        /// </summary>
        public static string BookMarkToString(ReaderHistoryItem item)
        {

            System.Text.StringBuilder strB = new System.Text.StringBuilder();
            if (!string.IsNullOrEmpty(item.Comment))
            {
                string strNew = item.Comment.Replace("\r\n", "\t\n\r\t");
                strB.Append(string.Format("0X0 0 {0}\r\n", strNew));
            }

            for (int i = 0; i < item.bookMarkList.Count; i++)
            {
                string tempStr = string.Empty;

                string strNew = item.bookMarkList[i].MarkName.Replace("\r\n", "\t\n\r\t");

                // A mark with this fixed name takes the history item's own chapter and offset, not
                // the values stored on the mark.
                if (strNew == "上次阅读")
                {
                    tempStr = string.Format("{0} {1} {2}\r\n", item.Chapter, item.Offset, strNew);
                }
                else
                {
                    tempStr = string.Format("{0} {1} {2}\r\n", item.bookMarkList[i].Chapter, item.bookMarkList[i].Offset, strNew);
                }
                strB.Append(tempStr);
            }

            return strB.ToString();
        }
        /// <summary>
        /// 将L Reader存储的字符串转换成ReaderHistoryItem对象
        /// </summary>
        public static void GetBookMark(ReaderHistoryItem item, string strBookMarks, int markCount)
        {
            string bookMarkInfo = strBookMarks;
            // A leading comment record is recognised with either zeros or capital letter O. The
            // comment is the text from index 6 up to the first CRLF. If that CRLF is missing,
            // Substring throws ArgumentOutOfRangeException. The comment line is part of markCount,
            // so it is taken off the count.
            if (bookMarkInfo.StartsWith("0X0 0 ") || bookMarkInfo.StartsWith("OXO 0 "))
            {
                int separatorIndex = bookMarkInfo.IndexOf("\r\n", 0);
                item.Comment = bookMarkInfo.Substring(6, separatorIndex - 6);
                item.Comment = item.Comment.Replace("\t\n\r\t", "\r\n");
                int len = bookMarkInfo.Length;
                bookMarkInfo = bookMarkInfo.Substring(separatorIndex + 2, len - separatorIndex - 2);
                markCount--;
                //如果ChapterIndex=-2 OffSet=一个带评语的空信息，只保存了评语。则将当前文件的评语信息，
                //直接添加到历史记录的Comment里面。
                if (item.bookMarkList.Count == 0 && item.Chapter == -2)
                    return;
            }

            
               
            // nPos walks the text one line per loop. If a second space exists and the token before
            // it is all digits, the line is "chapter offset name". If not, it is "offset name" and
            // the chapter becomes -1. For example, "3 120 x" gives chapter 3, offset 120 and name
            // x. "120 my note" gives offset 120, chapter -1 and name "my note", because nPos stays
            // after 120.
            int nPos = 0;
            for (int i = 0; i < markCount; i++)
            {
                string offset = string.Empty;
                string markName = string.Empty;
                string chapter = string.Empty;
                int n = bookMarkInfo.IndexOf(" ", nPos);
                if (n >= 0)
                {
                    offset = bookMarkInfo.Substring(nPos, n - nPos);
                    nPos = n + 1;
                }
                n = bookMarkInfo.IndexOf(" ", nPos);
                if (n >= 0)
                {
                    chapter = offset;
                    offset = bookMarkInfo.Substring(nPos, n - nPos);
                    char[] chars = offset.ToCharArray();
                    bool isNumber = true;
                    for (int t = 0; t < chars.Length; t++)
                    {
                        if (chars[t] < 0x30 || chars[t] > 0x39)
                        {
                            isNumber = false;
                            break;
                        }
                    }
                    if (isNumber)
                    {
                        nPos = n + 1;
                    }
                    else
                    {
                        offset = chapter;
                        chapter = "-1";
                    }
                }
                else
                    chapter = "-1";
                // A line with no CRLF leaves markName empty and nPos in place, so that line gives
                // no mark.
                n = bookMarkInfo.IndexOf("\r\n", nPos);
                if (n >= 0)
                {
                    markName = bookMarkInfo.Substring(nPos, n - nPos).Replace("\t\n\r\t", "\r\n");
                    nPos = n + 2;
                }
                // Lines with an empty offset or name are dropped. The chapter token is never
                // digit-checked, so non-numeric text there makes Convert.ToInt32 throw.
                if (offset.Length > 0 && markName.Length > 0)
                {
                    BookMark mark = new BookMark();
                    mark.Chapter = Convert.ToInt32(chapter);
                    mark.Offset = Convert.ToInt32(offset);
                    mark.MarkName = markName;
                    item.bookMarkList.Add(mark);
                }

            }
           
              
        }
        /// <summary>
        /// 获取阅读历史
        /// </summary>
        public static List<ReaderHistoryItem> GetHistory()
        {
            // Reads from a temp copy and leaves the device database untouched. A missing database,
            // a failed copy, a null table or an empty table gives an empty list.
            List<ReaderHistoryItem> itemList = new List<ReaderHistoryItem>();

            string strDatabaseName = "\\Application Data\\l Reader\\LReader.dat";
            if (FileDevice.Exists(strDatabaseName))
            {
                string tempFileName = System.IO.Path.GetTempPath() + System.IO.Path.GetFileName(strDatabaseName);
                if (System.IO.File.Exists(tempFileName))
                    System.IO.File.Delete(tempFileName);

                FileHelper dbFile = new FileHelper();
                if (!dbFile.CopyFromDevice( strDatabaseName, tempFileName))
                    return itemList;
                try
                {

                    SQLiteConnection conn = SQLiteClass.GetSQLiteConnection(string.Format("Data Source={0};", tempFileName));

                    string errorMsg = string.Empty;

                    System.Data.DataTable table = SQLiteClass.ExecuteSQL("Select * from ReadHistory", conn, ref errorMsg);
                    conn.Close();
                    if (table == null || table.Rows.Count <= 0)
                        return itemList;
                    foreach (System.Data.DataRow dr in table.Rows)
                    {
                        // Rows deleted from the read history stay in the table, flagged.
                        if (Convert.ToInt32(dr["IsDelFromReadHistory"]) != 0)
                            continue;
                        ReaderHistoryItem item = new ReaderHistoryItem();
                        item.FileFullPath = dr["FileName"].ToString();
                        // A null or non-numeric column makes Convert throw. The catch passes the
                        // error on rather than return a partial list.
                        item.Offset = Convert.ToInt32(dr["OffSet"]);
                        item.Chapter = Convert.ToInt32(dr["ChapterIndex"]);
                        item.DateTime = Convert.ToDateTime(dr["LastReadTime"]);
                        // The stored MarkCount includes the comment line, which GetBookMark takes
                        // off when it finds the comment record.
                        GetBookMark(item, dr["BookMark"].ToString(), Convert.ToInt32(dr["MarkCount"]));

                        itemList.Add(item);
                    }
                }
                catch 
                {
                    throw;
                }
            }
            return itemList;
        }
    }
}
