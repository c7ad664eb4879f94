using System;
using System.Xml.Serialization;
using System.IO;

namespace ConsoleApplication1
{
    public class Test
    {
        public Test()
        {
        }

        [STAThread]
        public static void Main()
        {
            // Every string stays null and every date stays MinValue, so the printed XML shows only
            // the three dates.
            Employee employee = new Employee();
            //Create instance of XmlSerializer class
            XmlSerializer xs = new XmlSerializer(typeof( Employee) );

            //Declare a StringWriter object to store our Xml
            StringWriter sw = new StringWriter();

            //Serialize object and write Xml to StringWriter
            xs.Serialize(sw, employee);

            //Display our Xml
            Console.WriteLine(sw.ToString());


            // Keeps the console window open until Enter is pressed.
            Console.ReadLine();
        }
    }

}
