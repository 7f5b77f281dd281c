/*
 * Holds one row about a person in a household listing: age, full name, gender, personal ID and a
 * status description. Each value is a string kept in a private backing field and returned
 * unchanged.
 */
namespace SelbeNex
{
    public class PersonalInHouseItem
    {

        private string _age;
        private string _fullName;
        private string _gender;
        private string _personalID;
        private string _statusOfPersonDesc;

        /// <summary>
        /// Age is stored as text and is not computed from a birth date. Sorting rows by it compares
        /// characters, so "9" sorts after "10".
        /// </summary>
        public string age
        {

            get
            {
                return _age;
            }

            set
            {
                _age = value;
            }

        }

        public string fullName
        {

            get
            {
                return _fullName;
            }

            set
            {
                _fullName = value;
            }

        }

        public string gender
        {

            get
            {
                return _gender;
            }

            set
            {
                _gender = value;
            }

        }

        public string personalID
        {

            get
            {
                return _personalID;
            }

            set
            {
                _personalID = value;
            }

        }

        public string statusOfPersonDesc
        {

            get
            {
                return _statusOfPersonDesc;
            }

            set
            {
                _statusOfPersonDesc = value;
            }

        }

    }
}
