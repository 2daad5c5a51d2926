# Stand-in for the print server (CUPS) that Mono's printing asks for its printers through libcups
# (CUPS_SERVER=127.0.0.1:<port>): the grids' print preview and printing (AGEPrinter.AGEPrint) need an
# installed printer. It answers the IPP operations libcups sends with one printer, "AGE", default and
# idle, serves its PPD (A4 and Letter) and keeps each job printed to it as a file in its folder.
#   CUPS-Get-Default, CUPS-Get-Printers, Get-Printer-Attributes: the printer's attributes
#   GET /printers/AGE.ppd: its PPD
#   Print-Job: the document, kept as FOLDER/job-<n>.ps
# Usage: server.py ADDRESS PORT FOLDER
import os
import struct
import sys
import threading
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer

PRINTER = 'AGE'
PPD = '''*PPD-Adobe: "4.3"
*FormatVersion: "4.3"
*FileVersion: "1.0"
*LanguageVersion: English
*LanguageEncoding: ISOLatin1
*PCFileName: "AGE.PPD"
*Manufacturer: "AGE"
*Product: "(AGE)"
*ModelName: "AGE"
*ShortNickName: "AGE"
*NickName: "AGE"
*PSVersion: "(3010.000) 0"
*LanguageLevel: "3"
*ColorDevice: False
*DefaultColorSpace: Gray
*FileSystem: False
*Throughput: "1"
*LandscapeOrientation: Plus90
*TTRasterizer: Type42
*OpenUI *PageSize/Media Size: PickOne
*OrderDependency: 10 AnySetup *PageSize
*DefaultPageSize: A4
*PageSize A4/A4: "<</PageSize[595 842]/ImagingBBox null>>setpagedevice"
*PageSize Letter/Letter: "<</PageSize[612 792]/ImagingBBox null>>setpagedevice"
*CloseUI: *PageSize
*OpenUI *PageRegion/Media Size: PickOne
*OrderDependency: 10 AnySetup *PageRegion
*DefaultPageRegion: A4
*PageRegion A4/A4: "<</PageSize[595 842]/ImagingBBox null>>setpagedevice"
*PageRegion Letter/Letter: "<</PageSize[612 792]/ImagingBBox null>>setpagedevice"
*CloseUI: *PageRegion
*DefaultImageableArea: A4
*ImageableArea A4/A4: "18 18 577 824"
*ImageableArea Letter/Letter: "18 18 594 774"
*DefaultPaperDimension: A4
*PaperDimension A4/A4: "595 842"
*PaperDimension Letter/Letter: "612 792"
*DefaultResolution: 300dpi
'''
lock = threading.Lock()


def attr(tag, name, *values):
    out = b''
    for i, v in enumerate(values):
        n = name.encode() if i == 0 else b''
        out += struct.pack('>BH', tag, len(n)) + n + struct.pack('>H', len(v)) + v
    return out


def text(s):
    return s.encode('utf-8')


def integer(i):
    return struct.pack('>i', i)


class Handler(BaseHTTPRequestHandler):
    protocol_version = 'HTTP/1.1'

    def send(self, status, body, ctype):
        self.send_response(status)
        self.send_header('Content-Type', ctype)
        self.send_header('Content-Length', str(len(body)))
        self.end_headers()
        self.wfile.write(body)

    def do_GET(self):
        if self.path.split('?')[0] == '/printers/%s.ppd' % PRINTER:
            return self.send(200, PPD.encode('latin-1'), 'application/vnd.cups-ppd')
        self.send(404, b'', 'text/plain')

    def do_POST(self):
        body = self.rfile.read(int(self.headers.get('Content-Length') or 0))
        op, request_id = struct.unpack('>HI', body[2:8])
        uri = 'ipp://%s/printers/%s' % (self.headers.get('Host', 'localhost'), PRINTER)
        printer = (attr(0x42, 'printer-name', text(PRINTER)) + attr(0x45, 'printer-uri-supported', text(uri)) +
                   attr(0x45, 'device-uri', text('file:///dev/null')) + attr(0x41, 'printer-info', text('AGE')) +
                   attr(0x41, 'printer-location', text('')) + attr(0x41, 'printer-make-and-model', text('AGE')) +
                   attr(0x23, 'printer-state', integer(3)) + attr(0x44, 'printer-state-reasons', text('none')) +
                   attr(0x22, 'printer-is-accepting-jobs', b'\x01') + attr(0x22, 'printer-is-shared', b'\x00') +
                   attr(0x23, 'printer-type', integer(0x4)) + attr(0x44, 'auth-info-required', text('none')) +
                   attr(0x44, 'job-sheets-default', text('none'), text('none')) +
                   attr(0x44, 'media-supported', text('iso_a4_210x297mm'), text('na_letter_8.5x11in')) +
                   attr(0x44, 'media-default', text('iso_a4_210x297mm')))
        groups, status = b'', 0
        if op in (0x4001, 0x4002, 0x000B):  # CUPS-Get-Default, CUPS-Get-Printers, Get-Printer-Attributes
            groups = b'\x04' + printer
        elif op == 0x0002:  # Print-Job: the document follows the attributes' end tag
            with lock:
                n = len([f for f in os.listdir(FOLDER) if f.startswith('job-')]) + 1
                with open(os.path.join(FOLDER, 'job-%d.ps' % n), 'wb') as f:
                    f.write(body[document_start(body):])
            groups = b'\x02' + attr(0x21, 'job-id', integer(n)) + attr(0x23, 'job-state', integer(9))
        else:
            status = 0x0501  # server-error-operation-not-supported
        answer = (struct.pack('>BBHI', 2, 0, status, request_id) + b'\x01' + attr(0x47, 'attributes-charset', text('utf-8')) +
                  attr(0x48, 'attributes-natural-language', text('en')) + groups + b'\x03')
        self.send(200, answer, 'application/ipp')


def document_start(body):
    i = 8
    while body[i] != 0x03:
        if body[i] < 0x10:  # a group tag
            i += 1
            continue
        name_len = struct.unpack('>H', body[i + 1:i + 3])[0]
        value_len = struct.unpack('>H', body[i + 3 + name_len:i + 5 + name_len])[0]
        i += 5 + name_len + value_len
    return i + 1


address, port, FOLDER = sys.argv[1:4]
os.makedirs(FOLDER, exist_ok=True)
ThreadingHTTPServer((address, int(port)), Handler).serve_forever()
