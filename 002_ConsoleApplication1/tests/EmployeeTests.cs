/*
 * Checks the XML an Employee produces, both through Test.Main with console output captured and
 * through XmlSerializer directly, expecting date elements to appear and string elements with no
 * value to be left out.
 */
using System;
using System.IO;
using System.Xml.Serialization;
using ConsoleApplication1;
using Xunit;

public class EmployeeTests
{
    [Fact]
    public void MainPrintsTheUnsetEmployeeWithItsDatesOnly()
    {
        var output = new StringWriter();
        Console.SetOut(output);
        // A blank input line lets any console read in Main return at once instead of waiting for a
        // keyboard.
        Console.SetIn(new StringReader(Environment.NewLine));
        Test.Main();
        string xml = output.ToString();
        // An unset DateTime is DateTime.MinValue, which serializes as 0001-01-01T00:00:00.
        Assert.Contains("<BirthDate>0001-01-01T00:00:00</BirthDate>", xml);
        Assert.Contains("<StartDate>0001-01-01T00:00:00</StartDate>", xml);
        Assert.Contains("<EndDate>0001-01-01T00:00:00</EndDate>", xml);
        // XmlSerializer writes no element for a null string, so an absent FName shows the name was
        // never set.
        Assert.DoesNotContain("<FName", xml);
    }

    [Fact]
    public void SetNamesAppearAndNullStringsAreLeftOut()
    {
        var employee = new Employee("Ada", "Lovelace") { BirthDate = new DateTime(1815, 12, 10) };
        var sw = new StringWriter();
        new XmlSerializer(typeof(Employee)).Serialize(sw, employee);
        string xml = sw.ToString();
        Assert.Contains("<FName>Ada</FName>", xml);
        Assert.Contains("<LName>Lovelace</LName>", xml);
        Assert.Contains("<BirthDate>1815-12-10T00:00:00</BirthDate>", xml);
        Assert.DoesNotContain("<Phone", xml);
        Assert.DoesNotContain("<SocSecurityNum", xml);
    }
}
