#!/usr/bin/env python3
"""Replacement for the cloud-disk share page that CallaTraDownloadEngine's DownloadHelper reads.

Usage: python3 stubs/sharepage.py PORT ROOT    (listens on 127.0.0.1 only)

A GET whose path contains "baidu" and ends in the name of a folder under ROOT gets a share page
embedding that folder's files, one entry each in name order, in the page's own form: a JSON list
inside a script string, each entry opening with {\\"fs_id\\": and ending with its download link,
http:\\/\\/www.<host>\\/<folder>\\/<file>\\"}, where <host> is the Host the request was sent to.
Any other path: 404.
"""
import json
import os
import sys
from urllib.parse import quote, unquote, urlsplit

from loopback import Handler, serve


class SharePage(Handler):
    content_type = "text/html; charset=utf-8"

    def do_GET(self):
        path = unquote(urlsplit(self.path).path)
        folder = path.rstrip("/").rsplit("/", 1)[-1]
        directory = os.path.join(sys.argv[2], folder)
        if "baidu" not in path or not folder or not os.path.isdir(directory):
            return self.reply(404, "Not Found: " + path)
        files = []
        for i, name in enumerate(sorted(os.listdir(directory))):
            files.append({"fs_id": i + 1, "server_filename": name,
                          "size": os.path.getsize(os.path.join(directory, name)),
                          "dlink": "http://www.%s/%s/%s" % (self.headers["Host"], quote(folder), quote(name))})
        # JSON escapes "/" as "\/"; the list is then written as a JavaScript string.
        listing = json.dumps(files, separators=(",", ":")).replace("/", "\\/")
        listing = listing.replace("\\", "\\\\").replace('"', '\\"')
        self.reply(200, '<html><body><script type="text/javascript">/*<![CDATA[*/\n'
                        'yunData.setData("%s");/*]]>*/</script></body></html>' % listing)


if __name__ == "__main__":
    serve(SharePage)
