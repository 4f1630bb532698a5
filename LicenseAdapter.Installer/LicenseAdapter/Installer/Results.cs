using System;
using System.Text;


namespace LicenseAdapter.Installer
{
    /// <summary>
    /// the result which will be returned by an action<br></br>
    /// use this object if you need customize return values
    /// </summary>
    /// <typeparam name="T">the type of the return value</typeparam>
    public class Results<T>
    {
        /// <summary>
        /// a flag for successcall
        /// </summary>
        private bool success;
        /// <summary>
        /// additional information which depends on the action
        /// </summary>
        private T additionalInfo;
        /// <summary>
        /// the log messages
        /// </summary>
        private System.Collections.Generic.IList<string> log;
        /// <summary>
        /// all exceptions which was throwed by the action
        /// </summary>
        private System.Collections.Generic.IList<Exception> exceptions;

        /// <summary>
        /// Initializes a new instance of <see cref="LicenseAdapter.Installer.Results&lt;T&gt;"/>.
        /// </summary>
        public Results() : base() { }

        /// <summary>
        /// Get or set a flag for successcall.
        /// </summary>
        /// <value>A <see cref="System.Boolean"/> which is <c>true</c> if the action has ended successfully; otherwise, <c>false</c>.</value>
        public bool Success
        {
            get { return success; }
            set { success = value; }
        }

        /// <summary>
        /// Get or set additional information which depends on the action
        /// </summary>
        /// <value>A <typeparamref name="T"/> which is used by the action to pass it return values</value>
        public T AdditionalInfo
        {
            get { return additionalInfo; }
            set { additionalInfo = value; }
        }

        /// <summary>
        /// Get or set the log messages
        /// </summary>
        /// <value>A <see cref="System.Collections.Generic.IList"/> with all log messages</value>
        public System.Collections.Generic.IList<string> Log
        {
            get { return log; }
            set { log = value; }
        }

        /// <summary>
        /// Get or set all exceptions which was throwed by the action
        /// </summary>
        /// <value>A <see cref="System.Collections.Generic.IList"/> with all design domain exceptions of the action</value>
        public System.Collections.Generic.IList<Exception> Exceptions
        {
            get { return exceptions; }
            set { exceptions = value; }
        }
    }

    public class MsgActionState_Exception : Exception
    {
        internal MsgActionState_Exception(bool[] legalStates, string where, string description, MsgActionState_Exception innerException)
            : base(string.Format(ResourceStrings.Get(1142708732), where, description, ToString(ResourceStrings.Get(1142708502), legalStates)), innerException)
        { }
        private static string ToString(string text, bool[] legalStates)
        {
            StringBuilder builder = new StringBuilder();
            builder.Append(text);
            builder.Append('(');
            if (legalStates != null && legalStates.Length > 0)
            {
                builder.Append(legalStates[0].ToString());
                for (int eachIndex = 1; eachIndex <= legalStates.Length - 1; eachIndex += 1)
                {
                    builder.Append('|');
                    builder.Append(legalStates[eachIndex].ToString());
                }
            }
            else
                builder.Append(ResourceStrings.Get(1142708481));
            builder.Append(')');
            return builder.ToString();
        }
    }

}
