using System;
using ExceptionBase;

// Example: prints the DataType value of the name given on the command line, then lists all five.
class Program
{
    static void Main(string[] args)
    {
        DataType type;
        if (args.Length > 0 && Enum.TryParse(args[0], true, out type))
            Console.WriteLine(args[0] + " = " + (int)type);
        foreach (DataType each in Enum.GetValues(typeof(DataType)))
            Console.WriteLine((int)each + " " + each);
    }
}
