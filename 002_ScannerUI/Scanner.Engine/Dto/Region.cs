/*
 * A region code and its name, as listed by GetRegionsAsync.
 */
namespace Scanner.Engine.Dto
{
    public class Region
    {
        public int Code { get; set; }

        public string Name { get; set; }
    }
}
