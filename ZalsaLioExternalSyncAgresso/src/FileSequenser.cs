/*
 * Keeps named counters, saved as a JSON list in data\FileSequenserData.json under the program
 * folder. The constructor loads the list, NextSequenceNumber increments the counter for a key in
 * memory, and SaveState writes the whole list back. A number therefore outlasts the run only after
 * SaveState.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace ZalsaLio.ExternalSync.Agresso
{
    public class FileSequenser
    {
        private static string PROGRAM_FOLDER = AppDomain.CurrentDomain.BaseDirectory;
        private static string DATA_FOLDER = Path.Combine(PROGRAM_FOLDER, "data");
        private static object lockMe = new object();

        private static string filename
        {
            get
            {
                return Path.Combine(DATA_FOLDER, "FileSequenserData.json");
            }
        }

        private List<Item> itemList;

        public class Item
        {
            public string Format { get; set; }
            public int Count { get; set; }
        }

        public FileSequenser()
        {
            if (File.Exists(filename))
            {
                itemList = JsonConvert.DeserializeObject<List<Item>>(File.ReadAllText(filename));
            }
            else
            {
                itemList = new List<Item>();
            }
        }

        /// <summary>
        /// The key is the date formatted with format, so each distinct formatted date has its own
        /// counter; a format that shows only the day restarts at 1 each day.
        /// </summary>
        public int NextSequenceNumber(string format, DateTime date)
        {
            return NextSequenceNumber(date.ToString(format));
        }

        public int NextSequenceNumber(string format)
        {
            var item = itemList.FirstOrDefault(x => x.Format == format);
            if (item == null)
            {
                // Create new
                item = new Item { Format = format, Count = 0 };
                itemList.Add(item);
            }
            item.Count++;
            return item.Count;
        }

        public void SaveState()
        {
            lock (lockMe)
            {
                if (!Directory.Exists(DATA_FOLDER))
                {
                    Directory.CreateDirectory(DATA_FOLDER);
                }
                File.WriteAllText(filename, JsonConvert.SerializeObject(itemList));
            }
        }
    }
}
