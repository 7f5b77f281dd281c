/*
 * Plain data holders with string values only: a result that carries a list of card records, a
 * personal image result, and a person who has a list of addresses. Each class stores exactly what
 * it is given through private backing fields, with no parsing, validation or defaults, so any
 * member never set reads back as null. Records nest in two places: LinkageCenterCardRequestData
 * entries sit in the Item list of the request result, and Address entries sit in the public
 * address field of Person. None of these classes creates those lists, so a caller must assign one
 * before adding entries.
 */
using System.Collections.Generic;

namespace SelbeNex
{
    /// <summary>
    /// The result pairs a status code and message with identity fields and the returned records.
    /// Nothing here ties code to whether Item holds entries, so a reader should check Item for null
    /// and for zero entries separately.
    /// </summary>
    public class returnResultOfIDCardRequestDocumentInformation
    {

        private string _code;
        private string _message;
        private string _pid;
        private string _TKEY;
        private string _OfficerPID;
        private string _OfficerCID;
        /// <summary>
        /// This stays null until a caller assigns a list. The setter stores the list reference it
        /// is given, so later changes to that list also show through Item.
        /// </summary>
        private List<LinkageCenterCardRequestData> _Item;

        /// <summary>
        /// The status is stored as text, and this class gives no meaning to any of its values. The
        /// message is set on its own and is not derived from the code.
        /// </summary>
        public string code
        {

            get
            {
                return _code;
            }

            set
            {
                _code = value;
            }

        }

        public string message
        {

            get
            {
                return _message;
            }

            set
            {
                _message = value;
            }

        }

        public string pid
        {

            get
            {
                return _pid;
            }

            set
            {
                _pid = value;
            }

        }

        /// <summary>
        /// Stored as given; nothing in this class links it to pid or to the officer fields.
        /// </summary>
        public string TKEY
        {

            get
            {
                return _TKEY;
            }

            set
            {
                _TKEY = value;
            }

        }

        public string OfficerPID
        {

            get
            {
                return _OfficerPID;
            }

            set
            {
                _OfficerPID = value;
            }

        }

        public string OfficerCID
        {

            get
            {
                return _OfficerCID;
            }

            set
            {
                _OfficerCID = value;
            }

        }

        /// <summary>
        /// No copy is made in either direction: readers and writers share one list instance.
        /// </summary>
        public List<LinkageCenterCardRequestData> Item
        {

            get
            {
                return _Item;
            }

            set
            {
                _Item = value;
            }

        }

    }



    /// <summary>
    /// One card record in the Item list of the result above. Each field is a plain string, so
    /// issueDate keeps whatever format the source supplied and must be parsed before any date
    /// comparison.
    /// </summary>
    public class LinkageCenterCardRequestData
    {

        private string _documentNumber;
        private string _personalID;
        private string _issueDate;
        private string _firstName;
        private string _lastName;

        public string documentNumber
        {

            get
            {
                return _documentNumber;
            }

            set
            {
                _documentNumber = value;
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

        public string issueDate
        {

            get
            {
                return _issueDate;
            }

            set
            {
                _issueDate = value;
            }

        }


        public string firstName
        {

            get
            {
                return _firstName;
            }

            set
            {
                _firstName = value;
            }

        }

        public string lastName
        {

            get
            {
                return _lastName;
            }

            set
            {
                _lastName = value;
            }

        }

    }


    /// <summary>
    /// Image holds the picture as text, not as a byte array, so the consumer has to reverse
    /// whatever encoding produced it. MineType is stored beside it and is never checked against the
    /// content.
    /// </summary>
    public class returnResultOfPersonalImage
    {


        private string _code;
        private string _message;
        private string _PID;
        private string _MineType;
        private string _Image;
        private string _TKEY;
        private string _OfficerPID;
        private string _OfficerCID;

        public string code
        {

            get
            {
                return _code;
            }

            set
            {
                _code = value;
            }

        }

        public string message
        {

            get
            {
                return _message;
            }

            set
            {
                _message = value;
            }

        }

        public string PID
        {

            get
            {
                return _PID;
            }

            set
            {
                _PID = value;
            }

        }

        public string MineType
        {

            get
            {
                return _MineType;
            }

            set
            {
                _MineType = value;
            }

        }

        /// <summary>
        /// An empty or null string is stored without error, so an empty result and a missing result
        /// look the same to a reader.
        /// </summary>
        public string Image
        {

            get
            {
                return _Image;
            }

            set
            {
                _Image = value;
            }

        }

        public string TKEY
        {

            get
            {
                return _TKEY;
            }

            set
            {
                _TKEY = value;
            }

        }

        public string OfficerPID
        {

            get
            {
                return _OfficerPID;
            }

            set
            {
                _OfficerPID = value;
            }

        }

        public string OfficerCID
        {

            get
            {
                return _OfficerCID;
            }

            set
            {
                _OfficerCID = value;
            }

        }


    }


    /// <summary>
    /// The name fields without a suffix and the EN-suffixed name fields are separate stores.
    /// Setting one set never fills the other, so a reader wanting both languages must check each
    /// for null.
    /// </summary>
    public class Person
    {
        /// <summary>
        /// This is a public field, not a property, so code that reflects only over properties will
        /// not see it. It is null until assigned.
        /// </summary>
        public List<Address> address;
        private string _Id;
        private string _tilte;
        private string _firstName;
        private string _lastName;
        private string _tiltEN;
        private string _firstNameEN;
        private string _lastNameEN;
        private string _gender;
        private string _genderCode;
        private string _dateOfBirth;
        private string _cardStatus;


        public string Id
        {
            get
            {
                return _Id;
            }

            set
            {
                _Id = value;
            }
        }

        public string tilte
        {
            get
            {
                return _tilte;
            }

            set
            {
                _tilte = value;
            }
        }

        public string firstName
        {
            get
            {
                return _firstName;
            }

            set
            {
                _firstName = value;
            }
        }

        public string lastName
        {
            get
            {
                return _lastName;
            }

            set
            {
                _lastName = value;
            }
        }

        public string tiltEN
        {
            get
            {
                return _tiltEN;
            }

            set
            {
                _tiltEN = value;
            }
        }

        public string firstNameEN
        {
            get
            {
                return _firstNameEN;
            }

            set
            {
                _firstNameEN = value;
            }
        }

        public string lastNameEN
        {
            get
            {
                return _lastNameEN;
            }

            set
            {
                _lastNameEN = value;
            }
        }

        /// <summary>
        /// gender and genderCode are kept apart. Changing one leaves the other as it was, so
        /// callers must keep the two consistent themselves.
        /// </summary>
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
        public string genderCode
        {
            get
            {
                return _genderCode;
            }

            set
            {
                _genderCode = value;
            }
        }

        /// <summary>
        /// Kept as a string with no format or range check, so an empty or malformed date is
        /// accepted and returned unchanged.
        /// </summary>
        public string dateOfBirth
        {
            get
            {
                return _dateOfBirth;
            }

            set
            {
                _dateOfBirth = value;
            }
        }

        public string cardStatus
        {
            get
            {
                return _cardStatus;
            }

            set
            {
                _cardStatus = value;
            }
        }
    }

    /// <summary>
    /// One entry in Person.address. Every part, including zipcode and home_no, is a string, so
    /// leading zeros such as "01000" and non-numeric house numbers such as "12/3" survive
    /// unchanged.
    /// </summary>
    public class Address
    {
        private string _home_id;
        private string _home_no;
        private string _soi;
        private string _road;
        private string _tumbon;
        private string _amphur;
        private string _province;
        private string _zipcode;

        public string home_id
        {
            get
            {
                return _home_id;
            }

            set
            {
                _home_id = value;
            }
        }
        public string home_no
        {
            get
            {
                return _home_no;
            }

            set
            {
                _home_no = value;
            }
        }
        public string soi
        {
            get
            {
                return _soi;
            }

            set
            {
                _soi = value;
            }
        }
        public string road
        {
            get
            {
                return _road;
            }

            set
            {
                _road = value;
            }
        }
        public string tumbon
        {
            get
            {
                return _tumbon;
            }

            set
            {
                _tumbon = value;
            }
        }

        public string amphur
        {
            get
            {
                return _amphur;
            }

            set
            {
                _amphur = value;
            }
        }

        public string province
        {
            get
            {
                return _province;
            }

            set
            {
                _province = value;
            }
        }

        /// <summary>
        /// No length or digit check is done, so any text, including an empty string, is stored as
        /// the postal code.
        /// </summary>
        public string zipcode
        {
            get
            {
                return _zipcode;
            }

            set
            {
                _zipcode = value;
            }
        }


    }




}
