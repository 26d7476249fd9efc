using Xunit;
public class Sanidade { [Fact] public void Roda() { Assert.True(true); } }
