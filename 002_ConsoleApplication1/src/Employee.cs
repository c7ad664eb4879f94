/*
 * Holds an employee's name, identity number, phone and three dates as public fields that
 * XmlSerializer writes out, which requires the parameterless constructor kept below.
 */
using System;
using System.Xml.Serialization;

namespace ConsoleApplication1
{
    public class Employee
    {

        //Fields
        public string FName;
        public string LName;
        public string SocSecurityNum;
        public string Phone;
        /// <summary>
        /// Dates left unset stay at DateTime.MinValue.
        /// </summary>
        public DateTime BirthDate;
        public DateTime StartDate;
        public DateTime EndDate;

        //Constructors
        public Employee()
        {
        }

        public Employee(string fName, string lName)
        {
            FName = fName;
            LName = lName;
        }

    }

}
