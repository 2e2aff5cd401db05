using Xunit;
public class Smoke { [Fact] public void Runs() { Assert.Equal("ZalmeRa", typeof(ZalmeRa.LangCountry).Assembly.GetName().Name); } }
