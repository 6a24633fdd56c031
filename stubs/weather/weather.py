#!/usr/bin/env python3
"""Stand-in for the two weather servers that the HomeScreen widget asks by name: the place search
(where.yahooapis.com) and the forecast feed (weather.yahooapis.com). It is an HTTP proxy on
127.0.0.1 that answers both from places.txt beside it; the widget reaches it through http_proxy.

    python3 stubs/weather/weather.py [port]     (default 8086)
"""
import http.server, os, re, sys, urllib.parse

PLACES = []
with open(os.path.join(os.path.dirname(os.path.abspath(__file__)), 'places.txt')) as f:
    for line in f:
        if line.strip() and not line.startswith('#'):
            PLACES.append(line.rstrip('\n').split('|'))


def find_place(text):
    """The place whose postal code, or "City, ST" / "City, Country", is the text, in any case."""
    text = re.sub(r'\s*,\s*', ', ', text.strip()).lower()
    for place in PLACES:
        if text and (text == place[1].lower() or text == (place[2] + ', ' + place[3]).lower()):
            return place
    return None


def places_answer(query):
    place = find_place(query)
    found = '<place><woeid>%s</woeid><name>%s</name></place>' % (place[0], place[2]) if place else ''
    return '<?xml version="1.0" encoding="UTF-8"?><places>%s</places>' % found


def forecast_answer(woeid, unit):
    place = next((p for p in PLACES if p[0] == woeid), None)
    if place is None:
        return None
    convert = (lambda f: str(round((int(f) - 32) * 5 / 9))) if unit == 'c' else (lambda f: f)
    _, _, city, region, code, text, temp, low, high = place
    # Attribute order matters: the widget splits these elements on quotes.
    return ('<?xml version="1.0" encoding="UTF-8"?>'
            '<rss version="2.0" xmlns:yweather="http://xml.weather.yahoo.com/ns/rss/1.0"><channel>'
            '<title>Weather - %s, %s</title><item>'
            '<yweather:condition text="%s" code="%s" temp="%s" />'
            '<description><![CDATA[<img src="/we/%s.gif"/><br />%s, %s %s]]></description>'
            '<yweather:forecast day="Today" date="" low="%s" high="%s" text="%s" code="%s" />'
            '</item></channel></rss>') % (city, region, text, code, convert(temp), code, text, convert(temp),
                                          unit.upper(), convert(low), convert(high), text, code)


class Handler(http.server.BaseHTTPRequestHandler):
    def do_GET(self):
        url = urllib.parse.urlsplit(self.path)
        path = urllib.parse.unquote(url.path)
        query = urllib.parse.parse_qs(url.query)
        body = None
        match = re.match(r"/v1/places\.q\('(.*)'\)$", path)
        if match:
            body = places_answer(match.group(1))
        elif path == '/forecastrss':
            body = forecast_answer(query.get('w', [''])[0], query.get('u', ['f'])[0].lower())
        if body is None:
            self.send_error(400, 'Invalid location')
            return
        data = body.encode('utf-8')
        self.send_response(200)
        self.send_header('Content-Type', 'text/xml; charset=utf-8')
        self.send_header('Content-Length', str(len(data)))
        self.end_headers()
        self.wfile.write(data)


if __name__ == '__main__':
    http.server.HTTPServer(('127.0.0.1', int(sys.argv[1]) if len(sys.argv) > 1 else 8086), Handler).serve_forever()
