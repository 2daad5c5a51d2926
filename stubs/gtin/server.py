# Stand-in for SEFAZ's centralized GTIN register query (CCG, ccgConsGTIN, SOAP 1.1) that the product
# screen calls (Produto.ValidaGTIN through FenvaRa.HttpWeb with XML\SOAPGTIN.xml). It reads the GTIN
# of the consGTIN it receives and answers a retConsGTIN: the product's name, NCM and GTIN type from
# gtins.json beside it; the rejection for a GTIN whose length or check digit is wrong, or that the
# register does not hold.
# Usage: server.py ADDRESS PORT
import json
import os
import re
import sys
from datetime import datetime
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer
from xml.sax.saxutils import escape

with open(os.path.join(os.path.dirname(os.path.abspath(__file__)), 'gtins.json'), encoding='utf-8') as f:
    GTINS = json.load(f)
ENVELOPE = ('<?xml version="1.0" encoding="utf-8"?><soap:Envelope xmlns:soap="http://schemas.xmlsoap.org/soap/envelope/">'
            '<soap:Body><ccgConsGTINResponse xmlns="http://www.portalfiscal.inf.br/nfe/wsdl/ccgConsGtin"><nfeResultMsg>'
            '<retConsGTIN versao="1.00" xmlns="http://www.portalfiscal.inf.br/nfe">%s</retConsGTIN>'
            '</nfeResultMsg></ccgConsGTINResponse></soap:Body></soap:Envelope>')


def check_digit_ok(gtin):
    total = sum(int(c) * (1 if i % 2 else 3) for i, c in enumerate(reversed(gtin[:-1])))
    return (10 - total % 10) % 10 == int(gtin[-1])


class Handler(BaseHTTPRequestHandler):
    def do_POST(self):
        request = self.rfile.read(int(self.headers.get('Content-Length') or 0)).decode('utf-8')
        m = re.search(r'<(?:\w+:)?GTIN>([^<]*)</', request)
        gtin = m.group(1).strip() if m else ''
        fields = [('verAplic', 'CCG-STUB'), ('cStat', ''), ('xMotivo', ''), ('dhResp', datetime.now().strftime('%Y-%m-%dT%H:%M:%S-03:00')), ('GTIN', gtin)]
        if not re.fullmatch(r'\d{8}|\d{12,14}', gtin) or not check_digit_ok(gtin):
            fields[1:3] = [('cStat', '9492'), ('xMotivo', 'Rejeição: GTIN inválido (tamanho ou dígito verificador)')]
        elif gtin not in GTINS:
            fields[1:3] = [('cStat', '9494'), ('xMotivo', 'Rejeição: GTIN inexistente no Cadastro Centralizado de GTIN')]
        else:
            fields[1:3] = [('cStat', '9490'), ('xMotivo', 'Consulta realizada com sucesso')]
            g = GTINS[gtin]
            fields += [('tpGTIN', g.get('tpGTIN', str(len(gtin)))), ('xProd', g['xProd']), ('NCM', g['NCM'])]
        data = (ENVELOPE % ''.join('<%s>%s</%s>' % (k, escape(v), k) for k, v in fields)).encode('utf-8')
        self.send_response(200)
        self.send_header('Content-Type', 'text/xml; charset=utf-8')
        self.send_header('Content-Length', str(len(data)))
        self.end_headers()
        self.wfile.write(data)


address, port = sys.argv[1:3]
ThreadingHTTPServer((address, int(port)), Handler).serve_forever()
