/*
 * Holds string key/value pairs, and a string list that can refuse blank or repeated entries. The
 * list stores pairs as "key:value" text and splits them back into Dict objects on request. Both
 * types are marked serializable.
 */
using System;
using System.Collections.Generic;

namespace obmevel
{
    [Serializable]
    public class Dict
    {
        private string _Key;

        public string Key
        {
            get { return _Key; }
            set { _Key = value; }
        }
        private string _Value;

        public string Value
        {
            get { return _Value; }
            set { _Value = value; }
        }


        public Dict()
        {
        }

        public Dict(string nKey, string nVal)
        {
            _Key = nKey;
            _Value = nVal;
        }

    }
    //****************************************************************
    [Serializable]
    public class Dicts : List<string>
    {
        private bool _unic;
        private bool _none;

        /// <summary>
        /// Splits the stored entry at ':' and keeps the first two parts. An index out of range, or
        /// an entry with no ':', throws inside the try and yields null. For "a:b:c" the result is
        /// key "a", value "b".
        /// </summary>
        public Dict getDict(int index)
        {
            try
            {
                Dict d = new Dict(this[index].Split(':')[0], this[index].Split(':')[1]);
                return d;
            }
            catch
            {
                return null;
            }
        }
        public bool none
        {
            get { return _none; }
            set { _none = value; }
        }

        public bool unic
        {
            get { return _unic; }
            set { _unic = value; }
        }
        /// <summary>
        /// Hides List.Add, so these checks apply only when called through a Dicts reference. With
        /// none set, text that is empty after trimming is dropped. With unic set, an item already
        /// in the list (exact IndexOf match) is skipped.
        /// </summary>
        public new void Add(string item)
        {
            if (_none)
            {
                if (item.Trim() == "") return;
            }

            if (unic)
            {

                if (this.IndexOf(item) == -1)
                    base.Add(item);
            }
            else
                base.Add(item);
        }
        public Dicts()
        {

        }
        public Dicts(bool nUnic)
        {
            _unic = nUnic;
        }
    }
}
