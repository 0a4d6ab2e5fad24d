using Xunit;
public class Tmp { [Fact] public void T() { Assert.Equal("de-DE", System.Globalization.CultureInfo.CurrentCulture.Name); Assert.Equal(1252, System.Text.Encoding.Default.CodePage); } }
