using System;

namespace Welnovel.DNN.Modules.DMX.Core8.Common {
    public static class UnNullExtensions {
        /// <summary>
        /// Reads and returns a string value from an Object
        /// </summary>
        /// <param name="input"></param>
        /// <returns></returns>
        public static string GetString(this object input) {
            if (input == null) return "";
            if (input == DBNull.Value) return "";
            return Convert.ToString(input);
        }
    }
}
