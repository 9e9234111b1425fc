#!/usr/bin/env python3
"""Stand-in for the maker's firmware web server, reached as an HTTP proxy on 127.0.0.1:PORT.

Serves the files under stubs/firmware/ for the path of any absolute URL asked for, so
http://host/Prime/Firmware/Versions.txt is stubs/firmware/Prime/Firmware/Versions.txt.
"""
import functools, http.server, os, sys, urllib.parse


class Handler(http.server.SimpleHTTPRequestHandler):
    def translate_path(self, path):
        return super().translate_path(urllib.parse.urlsplit(path).path)


root = os.path.join(os.path.dirname(os.path.abspath(__file__)), "firmware")
server = http.server.ThreadingHTTPServer(("127.0.0.1", int(sys.argv[1])), functools.partial(Handler, directory=root))
print("Firmware server on 127.0.0.1:%s" % sys.argv[1], flush=True)
server.serve_forever()
