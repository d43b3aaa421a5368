#!/usr/bin/python3
"""Stand-in for the CDN's management server (www.d2.cdnhost.example), which cannot be had here.

It answers what API.cs asks of http://www.d2.cdnhost.example/manage/domain_list.aspx:
  ?t=0&domain=D           the sites one of whose domains is D
  ?t=0&compare_date=DATE  the sites changed since DATE (the site's DateTime.ToString())
in the form API.Text2DataTable reads: a header line of tab-separated column names, then one line
a site, each ended by \\n; an empty data file gets an empty answer.
The sites come from a data file of that same form, read anew on each request; its column wsUpDate
holds each site's time of change, local time, as YYYY-MM-DD HH:MM:SS.

Usage: management.py DATAFILE [PORT]   (port 80 by default)
"""
import re
import sys
from datetime import datetime
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer
from urllib.parse import parse_qs, urlsplit

DOMAIN_COLUMNS = ("wsDomainSys", "wsDomain", "wsDomain1", "wsDomain2", "wsDomain3",
                  "wsDomainMobile", "wsDomainMobile2")


def parse_site_date(text):
    """Reads M/d/yyyy or yyyy/M/d, then H:mm:ss, with or without AM/PM."""
    numbers = [int(n) for n in re.findall(r"\d+", text)]
    year, month, day = numbers[:3] if numbers[0] > 31 else (numbers[2], numbers[0], numbers[1])
    hour = numbers[3]
    if re.search(r"[AP]M", text, re.I):
        hour = hour % 12 + (12 if re.search(r"PM", text, re.I) else 0)
    return datetime(year, month, day, hour, numbers[4], numbers[5])


class Handler(BaseHTTPRequestHandler):
    def do_GET(self):
        url = urlsplit(self.path)
        if url.path.lower() != "/manage/domain_list.aspx":
            return self.send_error(404)
        query = parse_qs(url.query)
        with open(sys.argv[1], encoding="utf-8") as data:
            lines = [line.rstrip("\r\n") for line in data if line.strip()]
        columns = lines[0].split("\t") if lines else []
        sites = [dict(zip(columns, line.split("\t"))) for line in lines[1:]]
        if "domain" in query:
            domain = query["domain"][0].lower()
            sites = [s for s in sites if any(s.get(c, "").lower() == domain for c in DOMAIN_COLUMNS)]
        elif "compare_date" in query:
            since = parse_site_date(query["compare_date"][0])
            sites = [s for s in sites if datetime.fromisoformat(s["wsUpDate"]) >= since]
        else:
            return self.send_error(400)
        body = "".join("\t".join(row) + "\n"
                       for row in [columns] + [[s.get(c, "") for c in columns] for s in sites] if lines)
        self.send_response(200)
        self.send_header("Content-Type", "text/plain; charset=utf-8")
        self.end_headers()
        self.wfile.write(body.encode("utf-8"))


ThreadingHTTPServer(("127.0.0.1", int(sys.argv[2]) if len(sys.argv) > 2 else 80), Handler).serve_forever()
