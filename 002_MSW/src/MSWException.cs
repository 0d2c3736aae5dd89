using System;

namespace MSW {
    /// <summary>
    /// MSW例外
    /// </summary>
    public class MSWException : Exception {
        /// <summary>
        /// MSW例外
        /// </summary>
        /// <param name="errCode">エラーコード</param>
        public MSWException(int errCode) : base() { ErrCode = errCode; }
        /// <summary>
        /// MSW例外
        /// </summary>
        /// <param name="errCode">エラーコード</param>
        /// <param name="message">説明</param>
        public MSWException(int errCode, string message) : base(message) { ErrCode = errCode; }
        /// <summary>
        /// MSW例外
        /// </summary>
        /// <param name="errCode">エラーコード</param>
        /// <param name="message">説明</param>
        /// <param name="innerException">詳細</param>
        public MSWException(int errCode, string message, Exception innerException)
            : base(message, innerException) { ErrCode = errCode; }

        /// <summary>
        /// エラーコード
        /// </summary>
        public int ErrCode { get; protected set; }
    }
}
