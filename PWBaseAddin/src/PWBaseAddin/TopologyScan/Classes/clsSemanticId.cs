/*
 * Holds one semantic identifier of a device, either as a literal value or as a set of
 * regular-expression patterns, and compares it against another instance. The first constructor
 * ties the object to a known enumSemanticId. The second builds a pattern-capable entry whose id is
 * Undefined and whose identity lives in its name strings. SetValue and SetValueRegExpr switch
 * between literal and pattern mode through m_RegExprFlag. DisplayValue reads that flag to render
 * text, and Compare reads it on the argument to choose between string equality and pattern
 * matching.
 */
using System;
using System.Collections.Generic;
using PWBaseAddin.BaseClasses;
using System.Text.RegularExpressions;

namespace PWBaseAddin.TopologyScan.Classes
{
    public class clsSemanticId : clsPWBaseClass
    {
        #region Members

        /// <summary>
        /// Picks the branch taken by Compare: Protocol compares against a pipe-separated list, the
        /// Id and DTM ids always yield Info, and every other value, including Undefined, uses the
        /// generic comparison.
        /// </summary>
        private enumSemanticId m_SemanticId;
        private string m_Name = "";
        private string m_SemanticName = "";
        /// <summary>
        /// Literal value; for Protocol it can hold several values joined by '|' as built up by
        /// SetValue, and it is the string Compare tests against the other instance's literal or
        /// patterns.
        /// </summary>
        private string m_Value = "";
        /// <summary>
        /// Patterns that must all match for Compare to report Match; null means there are no
        /// positive patterns.
        /// </summary>
        private List<string> m_ValueMatch;
        /// <summary>
        /// Exclusion pattern; the empty string means none, and a value that matches it is reported
        /// as NoMatch.
        /// </summary>
        private string m_ValueNoMatch = "";
        /// <summary>
        /// True when the match and exclusion patterns apply instead of m_Value; SetValue clears it
        /// and SetValueRegExpr recomputes it.
        /// </summary>
        private bool m_RegExprFlag;
        private bool m_IdValuesFlag;
        /// <summary>
        /// When set on either side of Compare, the generic branch returns NotApplicable before any
        /// value is looked at.
        /// </summary>
        private bool m_NotApplicableFlag;

        #endregion

        #region Construction

        /// <summary>
        /// Entry for a known id: the patterns stay null and empty, so the object starts in literal
        /// mode and SemanticName is the enum name.
        /// </summary>
        public clsSemanticId(enumSemanticId semanticid, string name, string value)
        {
            m_SemanticId = semanticid;
            m_SemanticName = semanticid.ToString();
            m_Value = value;
            m_Name = name;
        }

        /// <summary>
        /// Entry without a known id: the id is Undefined, so Compare always takes the generic
        /// branch for it, and regexrflag is stored as given rather than derived from the patterns
        /// as SetValueRegExpr does.
        /// </summary>
        public clsSemanticId(string name, string semaniticname, bool idvaluesflag, string value, List<string> valuematch, string valuenomatch, bool regexrflag, bool notapliccableflag)
        {
            m_SemanticId = enumSemanticId.Undefined;
            m_Name = name;
            m_SemanticName = semaniticname;
            m_Value = value;
            m_ValueMatch = valuematch;
            m_ValueNoMatch = valuenomatch;
            m_IdValuesFlag = idvaluesflag;
            m_RegExprFlag = regexrflag;
            m_NotApplicableFlag = notapliccableflag;
        }

        #endregion

        #region Properties

        public enumSemanticId SemanticId
        {
            get { return m_SemanticId; }
        }

        public List<string> ValueMatch
        {
            get { return m_ValueMatch; }
        }

        public string ValueNoMatch
        {
            get { return m_ValueNoMatch; }
        }

        /// <summary>
        /// In pattern mode the match patterns are joined with AND and the exclusion is appended
        /// inside NOT(...), e.g. ["a","b"] with exclusion "c" gives "a AND b AND NOT(c)"; with no
        /// patterns at all the result is empty.
        /// </summary>
        public string DisplayValue
        {
            get
            {
                string strValue = "";

                if (!m_RegExprFlag)    // set always m_Value
                {
                    strValue = m_Value;
                }
                else
                {
                    if (m_ValueMatch != null)
                    {
                        foreach (string strexpr in m_ValueMatch)
                        {
                            if (strValue != "")
                            {
                                strValue += " AND ";
                            }
                            strValue += strexpr;
                        }
                    }
                    if (m_ValueNoMatch != "")
                    {
                        if (strValue != "")
                        {
                            strValue += " AND NOT(" + m_ValueNoMatch + ")";
                        }
                        else
                        {
                            // With no match patterns the exclusion pattern is shown alone, inside
                            // the NOT wrapper.
                            strValue = "NOT(" + m_ValueNoMatch + ")";
                        }
                    }
                }
                return strValue;
            }
        }

        public string Value
        {
            get { return m_Value; }
        }

        public bool IdValuesFlag
        {
            get { return m_IdValuesFlag; }
            set { m_IdValuesFlag = value; }
        }

        /// <summary>
        /// Falls back to the enum name when no explicit name was set, so an instance from the
        /// second constructor with an empty name reads as "Undefined".
        /// </summary>
        public string Name
        {
            get 
            {
                if (m_Name != "")
                    return m_Name;
                else
                    return m_SemanticId.ToString();
            }
            set { m_Name = value; }
        }

        public string SemanticName
        {
            get { return m_SemanticName; }
        }

        public bool RegExprFlag
        {
            get { return m_RegExprFlag; }
        }

        public bool NotAppliccable
        {
            get { return m_NotApplicableFlag; }
        }
        #endregion

        #region Interface

        /// <summary>
        /// Tests this instance's value against comp, which supplies the literal or the patterns;
        /// the branch depends on this instance's id, not on comp's, and comp may be null.
        /// </summary>
        public enumSemanticMatch Compare(clsSemanticId comp = null)
        {
            enumSemanticMatch retval = enumSemanticMatch.Info;

            switch (m_SemanticId)
            {
                case enumSemanticId.Protocol:
                    retval = enumSemanticMatch.NoMatch;
                    if (comp == null)
                        break;
                    // Protocol matches when any pipe-separated part equals comp.Value exactly,
                    // e.g. "A|B" against "B" is Match and against "C" is NoMatch; a null comp
                    // stays NoMatch.
                    string[] values = m_Value.Split('|');
                    foreach (string val in values)
                    {
                        if (val == comp.Value)
                        {
                            retval = enumSemanticMatch.Match;
                            break;
                        }
                    }
                    break;
                // These ids are not compared and return Info whatever comp holds.
                case enumSemanticId.IdAddress:
                    break;
                case enumSemanticId.IdDeviceTag:
                    break;
                case enumSemanticId.IdSerialNumber:
                    break;
                case enumSemanticId.DTMName:
                    break;
                case enumSemanticId.DTMVendor:
                    break;
                case enumSemanticId.DTMDescription:
                    break;
                case enumSemanticId.DTMVersion:
                    break;
                default:
                    // Without a comparison partner the generic branch reports NotAvailable.
                    if (comp != null)
                    {
                        if (m_NotApplicableFlag == true)
                        {
                            retval = enumSemanticMatch.NotApplicable;
                        }
                        else if (comp.NotAppliccable)
                        {
                            retval = enumSemanticMatch.NotApplicable;
                        }
                        else if (!comp.RegExprFlag)
                        {
                            // Literal mode on comp: ordinal, case-sensitive equality of the two
                            // values.
                            if (m_Value == comp.Value)
                            {
                                retval = enumSemanticMatch.Match;
                            }
                            else
                            {
                                retval = enumSemanticMatch.NoMatch;
                            }
                        }
                        else
                        {
                            // Pattern mode on comp: every match pattern must hit somewhere in
                            // m_Value, since IsMatch is unanchored, and the loop stops at the
                            // first miss with NoMatch.
                            Regex expr = null;
                            if (comp.ValueMatch != null)
                            {
                                foreach (string str in comp.ValueMatch)
                                {
                                    expr = new Regex(str);
                                    if (expr.IsMatch(m_Value))
                                    {
                                        retval = enumSemanticMatch.Match;
                                    }
                                    else
                                    {
                                        retval = enumSemanticMatch.NoMatch;
                                        break;
                                    }
                                }
                            }
                            // The exclusion is checked only if no match pattern failed, e.g.
                            // patterns ["^4"] with exclusion "5$" on "405" pass the first step,
                            // then the exclusion hits and gives NoMatch. With neither match
                            // patterns nor exclusion, retval is still Info.
                            if (retval != enumSemanticMatch.NoMatch)
                            {
                                if (comp.ValueNoMatch != "")
                                {
                                    expr = new Regex(comp.ValueNoMatch);
                                    if (!expr.IsMatch(m_Value))
                                    {
                                        retval = enumSemanticMatch.Match;
                                    }
                                    else
                                    {
                                        retval = enumSemanticMatch.NoMatch;
                                    }
                                }

                            }
                        }
                    }
                    else
                    {
                        retval = enumSemanticMatch.NotAvailable;
                    }

                    break;
            }

            return retval;
        }

        /// <summary>
        /// Stores a literal and leaves pattern mode; for Protocol the value is appended, so calls
        /// with "A" then "B" on an empty value leave "A|B", which Compare splits again.
        /// </summary>
        public void SetValue(string value)
        {
            if (m_SemanticId == enumSemanticId.Protocol)
            {
                if (m_Value != "")
                {
                    m_Value = m_Value + "|" + value;
                }
                else
                {
                    m_Value = value;
                }
            }
            else
            {
                m_Value = value;
            }

            m_RegExprFlag = false;
        }

        /// <summary>
        /// Enters pattern mode when a match list is given, even an empty one, or when the exclusion
        /// is non-empty; m_Value is kept but DisplayValue no longer shows it.
        /// </summary>
        public void SetValueRegExpr(List<string> valuematch, string valuenomatch)
        {
            m_ValueMatch = valuematch;
            m_ValueNoMatch = valuenomatch;
            m_RegExprFlag = (m_ValueMatch != null) || (m_ValueNoMatch != "");
        }

        public void SetNotApplicableFlag(bool flag)
        {
            m_NotApplicableFlag = flag;
        }

        public void SetName(string name)
        {
            m_Name = name;
        }

        #endregion
    }
}
