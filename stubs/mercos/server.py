# Stand-in for the Mercos sales-force API (app.mercos.com/api/v1/...) that IntMercos and the deletion
# syncs (Integracao.MEDelClasses) call. It keeps every record in its data folder, one JSON file per
# record: FOLDER/<resource>/<id>.json (produtos, clientes, tabelas_preco, pedidos, usuarios...).
#   GET  /api/v1/<resource>[?alterado_apos=yyyy-MM-dd HH:mm:ss]  the records (changed after the date)
#   POST /api/v1/<resource>                 keeps a new record; 201 with its id in header MeusPedidosID
#   PUT  /api/v1/<resource>/<id>            changes the record (404 when there is none)
#   POST /api/v1/<resource>/<id>/<part>     keeps the body as the record's <part> (pedidos/<id>/status)
# Like the real service it asks for the ApplicationToken and CompanyToken headers (401 without them)
# and refuses a record without the fields it requires (412, {"mensagem", "erros": [{campo, mensagem}]}).
# An order a seller sent is a file placed in FOLDER/pedidos (sellers in usuarios, extras in
# campos_extras_pedido).
# Usage: server.py ADDRESS PORT FOLDER
import json
import os
import sys
import threading
from datetime import datetime
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer
from urllib.parse import parse_qs, unquote, urlsplit

REQUIRED = {'produtos': ['codigo', 'nome'], 'clientes': ['razao_social', 'cnpj'], 'tabelas_preco': ['nome'],
            'produtos_tabela_preco': ['produto_id', 'tabela_id', 'preco'], 'imagens_produto': ['produto_id', 'imagem_base64']}
lock = threading.Lock()


class Handler(BaseHTTPRequestHandler):
    def answer(self, status, body=None, headers=()):
        data = b'' if body is None else json.dumps(body, ensure_ascii=False).encode('utf-8')
        self.send_response(status)
        for k, v in headers:
            self.send_header(k, v)
        self.send_header('Content-Type', 'application/json; charset=utf-8')
        self.send_header('Content-Length', str(len(data)))
        self.end_headers()
        self.wfile.write(data)

    def parts(self):
        url = urlsplit(self.path)
        p = [unquote(x) for x in url.path.split('/') if x]
        # /api/v1/<resource>[/<id>[/<part>]]
        if len(p) < 3 or p[0] != 'api':
            return None, parse_qs(url.query)
        return p[2:], parse_qs(url.query)

    def records(self, resource):
        folder = os.path.join(FOLDER, resource)
        found = []
        for name in os.listdir(folder) if os.path.isdir(folder) else []:
            if name.endswith('.json'):
                with open(os.path.join(folder, name), encoding='utf-8') as f:
                    found.append(json.load(f))
        return sorted(found, key=lambda r: int(r.get('id', 0)))

    def save(self, resource, record):
        os.makedirs(os.path.join(FOLDER, resource), exist_ok=True)
        name = os.path.join(FOLDER, resource, '%s.json' % record['id'])
        with open(name + '.tmp', 'w', encoding='utf-8') as f:
            json.dump(record, f, ensure_ascii=False, indent=1)
        os.replace(name + '.tmp', name)

    def body(self):
        n = int(self.headers.get('Content-Length') or 0)
        try:
            b = json.loads(self.rfile.read(n).decode('utf-8') or 'null')
        except ValueError:
            b = None
        return b

    def authorized(self):
        if self.headers.get('ApplicationToken') and self.headers.get('CompanyToken'):
            return True
        self.answer(401, {'mensagem': 'ApplicationToken e CompanyToken são obrigatórios.'})
        return False

    def do_GET(self):
        p, q = self.parts()
        if p is None or len(p) != 1:
            return self.answer(404, {'mensagem': 'URL não encontrada.'})
        if not self.authorized():
            return
        found = self.records(p[0])
        after = q.get('alterado_apos', [''])[0]
        if after:
            found = [r for r in found if r.get('ultima_alteracao', after) >= after]
        self.answer(200, found)

    def do_POST(self):
        p, _ = self.parts()
        if p is None or len(p) not in (1, 3):
            return self.answer(404, {'mensagem': 'URL não encontrada.'})
        if not self.authorized():
            return
        body = self.body()
        if not isinstance(body, dict):
            return self.answer(400, {'mensagem': 'JSON inválido.'})
        with lock:
            if len(p) == 3:
                record = next((r for r in self.records(p[0]) if str(r['id']) == p[1]), None)
                if record is None:
                    return self.answer(404, {'mensagem': 'Registro %s não encontrado.' % p[1]})
                record[p[2]] = body
                record['ultima_alteracao'] = now()
                self.save(p[0], record)
                return self.answer(200)
            missing = [c for c in REQUIRED.get(p[0], []) if body.get(c) in (None, '')]
            if missing:
                return self.answer(412, {'mensagem': 'Dados inválidos.',
                                         'erros': [{'campo': c, 'mensagem': 'Campo obrigatório.'} for c in missing]})
            body['id'] = max([int(r['id']) for r in self.records(p[0])] + [0]) + 1
            body['ultima_alteracao'] = now()
            self.save(p[0], body)
        self.answer(201, None, [('MeusPedidosID', str(body['id']))])

    def do_PUT(self):
        p, _ = self.parts()
        if p is None or len(p) != 2:
            return self.answer(404, {'mensagem': 'URL não encontrada.'})
        if not self.authorized():
            return
        body = self.body()
        if not isinstance(body, dict):
            return self.answer(400, {'mensagem': 'JSON inválido.'})
        with lock:
            record = next((r for r in self.records(p[0]) if str(r['id']) == p[1]), None)
            if record is None:
                return self.answer(404, {'mensagem': 'Registro %s não encontrado.' % p[1]})
            record.update(body)
            record['id'] = int(p[1])
            record['ultima_alteracao'] = now()
            self.save(p[0], record)
        self.answer(200, None, [('MeusPedidosID', p[1])])


def now():
    return datetime.now().strftime('%Y-%m-%d %H:%M:%S')


address, port, FOLDER = sys.argv[1:4]
os.makedirs(FOLDER, exist_ok=True)
ThreadingHTTPServer((address, int(port)), Handler).serve_forever()
