/*
 * Records one error log entry: its class, its text and the local time at which the entry was
 * created, all fixed after construction.
 */
using System;
using PWBaseAddin.BaseClasses;

namespace PWBaseAddin.TopologyScan
{
    public class clsErrorLogEntry : clsPWBaseClass
    {
        enumErrorLogClass m_ErrorLogClass;
        string  m_ErrorText = "";
        /// <summary>
        /// The field initializer stamps the local time, not UTC, at the moment the object is
        /// constructed.
        /// </summary>
        DateTime m_TimeStamp = DateTime.Now;

        public clsErrorLogEntry(enumErrorLogClass errorlogclass, string errortext)
        {
            m_ErrorLogClass = errorlogclass;
            m_ErrorText = errortext;
        }

        protected override bool Dispose(bool disposing)
        {
            return base.Dispose(disposing);
        }

        public enumErrorLogClass ErrorLogClass
        {
            get
            {
                return m_ErrorLogClass;
            }
        }

        public string ErrorText
        {
            get
            {
                return m_ErrorText;
            }
        }


        public DateTime TimeStamp
        {
            get
            {
                return m_TimeStamp;
            }
        }

    }
}
