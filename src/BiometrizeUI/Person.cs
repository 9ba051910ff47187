namespace BiometrizeUI
{
    /// <summary>The person read from an ID card: identification, names, birth date, gender and blood type.</summary>
    public class Person
    {
        public Person(string identification)
        {
            Identification = identification;
        }

        public string Identification { get; set; }
        public string Name1 { get; set; }
        public string Name2 { get; set; }
        public string LastName1 { get; set; }
        public string LastName2 { get; set; }
        public string Birthdate { get; set; }
        public string Gender { get; set; }
        public string RH { get; set; }
    }
}
