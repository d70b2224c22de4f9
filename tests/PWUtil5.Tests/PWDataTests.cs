/*
 * Round-trip tests for PWDataWriter and PWDataReader over memory streams. The writer emits a
 * named, versioned node of typed items. The reader gives each item back by name through GetValue,
 * returning false and the given default for an absent name. The second test feeds hand-written XML
 * to show the reader also takes items whose values are plain text.
 */
using System;
using System.Drawing;
using System.IO;
using PWUtil5.Resources;
using Xunit;

namespace PWUtil5.Tests
{
    public class PWDataTests
    {
        [Fact]
        public void WriterOutputReadsBackValueByValue()
        {
            var stream = new MemoryStream();
            var date = new DateTime(2020, 5, 17, 8, 30, 15);
            var bitmap = new Bitmap(3, 2);
            bitmap.SetPixel(1, 1, Color.Red);
            var writer = new PWDataWriter(stream, "Node", "1.2");
            // The value holds <, > and &, so it only comes back equal if the writer escapes them
            // and the reader restores them.
            writer.AddData("s", "Tag <1> & more");
            writer.AddData("i", -42);
            // 1L << 40 is 1099511627776, beyond int range, so a value cut to 32 bits would not
            // compare equal.
            writer.AddData("l", 1L << 40);
            writer.AddData("d", date);
            writer.AddData("b", true);
            writer.AddData("a", new byte[] { 0, 1, 255 });
            var appIcon = SystemIcons.Application;
            writer.AddData("icon", appIcon);
            writer.AddData("bmp", bitmap);
            writer.Close();
            // ToArray copies the written bytes, so the reader's stream is new and starts at
            // position 0.
            var bytes = stream.ToArray();

            var reader = new PWDataReader(new MemoryStream(bytes));
            Assert.True(reader.IsValid());
            Assert.Equal("Node", reader.Name);
            Assert.Equal("1.2", reader.Version);
            Assert.True(reader.GetValue("s", out string s, ""));
            Assert.Equal("Tag <1> & more", s);
            Assert.True(reader.GetValue("i", out int i, 0));
            Assert.Equal(-42, i);
            Assert.True(reader.GetValue("l", out long l, 0L));
            Assert.Equal(1L << 40, l);
            Assert.True(reader.GetValue("d", out DateTime d, DateTime.MinValue));
            Assert.Equal(date, d);
            Assert.True(reader.GetValue("b", out bool b, false));
            Assert.True(b);
            Assert.True(reader.GetValue("a", out byte[] a));
            Assert.Equal(new byte[] { 0, 1, 255 }, a);
            Assert.True(reader.GetValue("icon", out Icon icon, null));
            // The icon is compared by size only, and the bitmap by the one pixel at (1,1) that was
            // set to red.
            Assert.Equal(appIcon.Size, icon.Size);
            Assert.True(reader.GetValue("bmp", out Bitmap bmp, null));
            Assert.Equal(Color.Red.ToArgb(), bmp.GetPixel(1, 1).ToArgb());
            // For a name with no item, the result is false and the out value is the default passed
            // in.
            Assert.False(reader.GetValue("missing", out string m, "def"));
            Assert.Equal("def", m);
        }

        [Fact]
        public void DataItemsWithPlainTextAreAllRead()
        {
            // Element names, the name and version attributes and the dataType values mirror what
            // the reader expects; PWInt32's text "2" must be parsed to an int.
            var xml = "<PWData><PWDataHeader name=\"Node\" version=\"1\"/>"
                + "<PWDataItem name=\"a\" dataType=\"PWString\">A</PWDataItem>"
                + "<PWDataItem name=\"b\" dataType=\"PWInt32\">2</PWDataItem></PWData>";

            var reader = new PWDataReader(new MemoryStream(System.Text.Encoding.UTF8.GetBytes(xml)));
            Assert.True(reader.GetValue("a", out string a, ""));
            Assert.Equal("A", a);
            Assert.True(reader.GetValue("b", out int b, 0));
            Assert.Equal(2, b);
        }
    }
}
