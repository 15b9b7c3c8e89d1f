#!/usr/bin/env python3
"""Stand-in for the download and support sites that the code names: an HTTP proxy on
127.0.0.1 that answers every request, whatever its host, with the file at the URL's path
under DIR (so /downloads/ide/372_ides.zip is DIR/downloads/ide/372_ides.zip), else 404.
Point http_proxy at it: python3 stubs/sites.py PORT DIR"""
import functools, http.server, sys, urllib.parse


class Handler(http.server.SimpleHTTPRequestHandler):
    def translate_path(self, path):
        return super().translate_path(urllib.parse.urlsplit(path).path)


port, folder = int(sys.argv[1]), sys.argv[2]
http.server.ThreadingHTTPServer(('127.0.0.1', port), functools.partial(Handler, directory=folder)).serve_forever()
