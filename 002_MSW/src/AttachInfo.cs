using System;
using System.Collections.Generic;
using System.Linq;

namespace MSW {
    /// <summary>
    /// メールに添付するファイルの情報
    /// </summary>
    public class AttachInfo {
        /// <summary>
        /// メールに添付するファイルパス
        /// </summary>
        public string File { get; protected set; }
        /// <summary>
        /// メールに添付するファイルのMIME
        /// </summary>
        public string Mime { get; protected set; }

        /// <summary>
        /// 添付ファイル情報
        /// </summary>
        /// <param name="file">メールに添付するファイルパス</param>
        /// <param name="mime">メールに添付するファイルのMIME</param>
        public AttachInfo(string file, string mime) {
            this.File = file;
            this.Mime = mime;
        }
    }

    /// <summary>
    /// メールに添付するファイルの情報の集合
    /// </summary>
    public class Attaches {
        /// <summary>
        /// 添付ファイル一覧
        /// </summary>
        protected Dictionary<string, string> map = new Dictionary<string, string>();

        /// <summary>
        /// 添付ファイル一覧
        /// </summary>
        protected internal Attaches() {
        }

        /// <summary>
        /// 添付ファイルの情報を追加する (MIMEは自動取得)
        /// </summary>
        /// <param name="file">メールに添付するファイルパス</param>
        public void Add(string file) {
            // The file path is the key, so adding the same path again keeps one entry; the empty
            // MIME string tells the sender to pick the type itself.
            this.map[file] = "";
        }

        /// <summary>
        /// 添付ファイルの情報を追加する
        /// </summary>
        /// <param name="file">メールに添付するファイルパス</param>
        /// <param name="mime">メールに添付するファイルのMIME</param>
        public void Add(string file, string mime) {
            // A repeated path overwrites the earlier MIME rather than adding a second attachment.
            this.map[file] = mime;
        }

        /// <summary>
        /// 添付ファイルの情報を追加する (MIMEは自動取得)
        /// </summary>
        /// <param name="files">メールに添付するファイルパス群</param>
        public void AddRange(params string[] files) {
            // Each path goes through Add, so duplicates collapse and every entry gets an empty
            // MIME.
            foreach (var i in files) Add(i);
        }

        /// <summary>
        /// 添付ファイルの情報を追加する (MIMEは自動取得)
        /// </summary>
        /// <param name="files">メールに添付するファイルパス群</param>
        public void AddRange(IEnumerable<string> files) {
            foreach (var i in files) Add(i);
        }

        /// <summary>
        /// 添付ファイルパスを列挙する
        /// </summary>
        /// <returns>添付ファイルパス群</returns>
        public string[] List() {
            var arr = new string[this.map.Count];
            this.map.Keys.CopyTo(arr, 0);
            return arr;
        }

        /// <summary>
        /// 添付ファイルパスを削除する
        /// </summary>
        /// <param name="file">メールに添付するファイルパス</param>
        public void Remove(string file) {
            // Removing a path that was never added does nothing and raises no error.
            if (this.map.ContainsKey(file)) this.map.Remove(file);
        }

        /// <summary>
        /// 添付ファイルの数
        /// </summary>
        public int Count {
            get {
                return this.map.Count;
            }
        }

        /// <summary>
        /// 添付ファイル一覧
        /// </summary>
        /// <returns>添付ファイル情報群</returns>
        public AttachInfo[] Get() {
            List<AttachInfo> list = new List<AttachInfo>();
            // Builds fresh AttachInfo objects on each call, so changing the returned array leaves
            // this collection unchanged.
            foreach (var i in this.map) list.Add(new AttachInfo(i.Key, i.Value));
            return list.ToArray();
        }
    }
}
