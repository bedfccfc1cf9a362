/// <summary>
/// Holds a country code and name, set once in the constructor and only read back afterwards.
/// </summary>
public class Country
{

    private string code, name;
    public Country(string code, string name)
    {
        this.code = code;
        this.name = name;
    }

    public string getCode()
    {
        return code;
    }

    public string getName()
    {
        return name;
    }

}
