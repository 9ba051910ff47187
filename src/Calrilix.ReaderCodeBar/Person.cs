/*
 * Holds the identity fields that the reader fills in: a number, lists of surnames and names,
 * gender, birth date and blood type as text. The constructor creates the name lists empty, so
 * callers add entries directly, and the other strings start empty.
 */
using System.Collections.Generic;

namespace Calrilix.ReaderCodeBar
{
    public class Person
    {
        private string _NoIdentity = "";
        private List<string> _Names;
        private List<string> _LastName;
        private string _Gender = "";
        private string _Birthdate = "";
        private string _RH = "";

        public string NoIdentity
        {
            get { return _NoIdentity; }
            set { _NoIdentity = value; }
        }

        public List<string> Names
        {
            get { return _Names; }
            set { _Names = value; }
        }

        public List<string> LastName
        {
            get { return _LastName; }
            set { _LastName = value; }
        }

        public string Gender
        {
            get { return _Gender; }
            set { _Gender = value; }
        }

        public string Birthdate {
            get { return _Birthdate; }
            set { _Birthdate = value; }
    }

        public string RH
        {
            get { return _RH; }
            set { _RH = value; }
        }

        /// <summary>
        /// Only the number is set here; scans read through the format files fill nothing else.
        /// </summary>
        public Person(string Identity)
        {
            _Names = new List<string>();
            _LastName = new List<string>();
            _NoIdentity = Identity;
        }
    }
}
